' Runs the database side of a background agent: it records the agent's presence in
' SoftwareConnections, turns new Alarm rows into command strings, e-mails and alarm-watch reports,
' fires escalations, runs scheduled backups and reports, and pushes holiday tables to panels. Most
' entry points first check DatabaseState.CanConnect. When opening a connection fails they log the
' error, set CanConnect to False and return their no-database value, and nothing here sets the
' flag back to True. Callers drive the class by polling: GetMaxTransactionNumber seeds a
' transaction cursor that ProcessNewTransactions advances by reference. CheckAlarmWatch writes
' AlarmWatchRun rows that CheckAlarmWatchNextReportRun later reads, counts and deletes. Mail goes
' through SMTP, reports are rendered with Telerik Reporting, and failures are recorded through
' ErrorManagement and SystemTransaction.
Imports Valvivio.ApplicationSettings
Imports Valvivio.ApplicationSettings.AppSettings
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.IO
Imports System.Net.Mail
Imports System.Text

Namespace DAL
''' <summary>
''' Holds only Shared members and no fields, so every call opens and disposes its own connections.
''' State carried between calls lives in database tables and in the ByRef arguments that callers
''' pass back in.
''' </summary>
Friend Class Agent

#Region "Connection Status"
    ''' <summary>
    ''' Registers this machine's SoftwareConnections row for the default principal and the
    ''' application title when loggingIn is True, and removes it when False. On login it returns Yes
    ''' when the same principal and software name already has a row from a different machine, and No
    ''' otherwise; logout always returns No. NoDatabaseConnection comes back when CanConnect is
    ''' already False or any open fails. addSystemTransaction also refreshes LastLogIn and
    ''' SoftwareVersion on an existing row, and writes system transaction 15 on login or 16 on
    ''' logout.
    ''' </summary>
    Public Shared Function UpdateConnectionStatus(ByVal loggingIn As Boolean, Optional ByVal addSystemTransaction As Boolean = False) As ReturnStatus

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return ReturnStatus.NoDatabaseConnection

        ' Stays No unless the final login check finds a row from another machine; the logout
        ' branch never changes it.
        Dim status As ReturnStatus = ReturnStatus.No

        '' we need to find out if another Agent is running...
        '' if so, we've named ourselves the same.
        '' to detect other instances on same server, we need to kill the other processes here first, otherwise sp_WhoIsActive shows them as running even though they aren't

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return ReturnStatus.NoDatabaseConnection
            End Try

            ' Runs sp_KillSessions on its own short-lived connection before any
            ' SoftwareConnections work, for both login and logout; the comment above gives the
            ' reason. Its result is not read, and an exception from the procedure is not caught
            ' here.
            Using cmd As DbCommand = GetNewCommand("sp_KillSessions", connection, 90)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' These four parameter objects are built once and shared by every command below. Each
        ' command clears its collection before disposal, so the objects are detached before they
        ' are added to the next command.
        Dim principalIDParameter As DbParameter = CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, ValvivioPrincipal.DefaultPrincipalID)
        Dim machineNameParameter As DbParameter = CreateParameterWithValue("@MachineName", DbDataType.NVarChar, 50, System.Environment.MachineName)
        Dim softwareNameParameter As DbParameter = CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, My.Application.Info.Title.ToString)
        Dim softwareVersionParameter As DbParameter = CreateParameterWithValue("@SoftwareVersion", DbDataType.NVarChar, 50, My.Application.Info.Version.ToString)

        ' On login, one connection carries, in order, the upsert of this machine's row, the
        ' cleanup of stale rows, licences and failed logins, and the check for the same principal
        ' on other machines. Refreshing LastSeen first keeps this row out of the 20-minute delete.
        ' The licence release and the other-machine check run after stale rows are gone, so a
        ' machine that stopped without logging out neither keeps a licence nor counts as running.
        If loggingIn Then
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return ReturnStatus.NoDatabaseConnection
                End Try

                ' Looks for this machine's own row. Only whether a row exists is used, to choose
                ' between UPDATE and INSERT.
                Dim checkQuery As String = "SELECT * FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"

                Dim insertUpdateQuery As String
                Using checkCommand As DbCommand = GetNewCommand(checkQuery, connection, 90)

                    checkCommand.Parameters.Add(principalIDParameter)
                    checkCommand.Parameters.Add(machineNameParameter)
                    checkCommand.Parameters.Add(softwareNameParameter)

                    insertUpdateQuery = String.Empty

                    Using rdr As DbDataReader = checkCommand.ExecuteReader
                        ' For an existing row, a plain call only refreshes LastSeen, while
                        ' addSystemTransaction also stamps LastLogIn and SoftwareVersion. With no
                        ' row, both times and the version are inserted under the same fixed
                        ' principal name that Heartbeat uses.
                        If rdr.HasRows Then
                            If addSystemTransaction Then
                                insertUpdateQuery = "UPDATE SoftwareConnections SET LastSeen = GETUTCDATE(), LastLogIn = GETUTCDATE(), SoftwareVersion = @SoftwareVersion WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
                            Else
                                insertUpdateQuery = "UPDATE SoftwareConnections SET LastSeen = GETUTCDATE() WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
                            End If
                        Else
                            insertUpdateQuery = "INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES (@PrincipalID, @MachineName, @SoftwareName, 'Valvivio System', GETUTCDATE(), GETUTCDATE(), @SoftwareVersion)"
                        End If
                    End Using

                    ' Detaches the shared parameters so they can be added to insertUpdateCommand
                    ' next.
                    checkCommand.Parameters.Clear()

                End Using

                ' The INSERT and the addSystemTransaction UPDATE reference all four parameters.
                ' The plain UPDATE does not use @SoftwareVersion, but it is added to the command
                ' regardless.
                Using insertUpdateCommand As DbCommand = GetNewCommand(insertUpdateQuery, connection, 90)

                    insertUpdateCommand.Parameters.Add(principalIDParameter)
                    insertUpdateCommand.Parameters.Add(machineNameParameter)
                    insertUpdateCommand.Parameters.Add(softwareNameParameter)
                    insertUpdateCommand.Parameters.Add(softwareVersionParameter)

                    insertUpdateCommand.ExecuteNonQuery()

                    insertUpdateCommand.Parameters.Clear()
                End Using


                '' This here because the server is often the only one logging in when not working...
                '' remove any lingering connections (older than 20 minutes we reckon they have been)
                Dim deletePeopleQuery As String = "DELETE FROM SoftwareConnections WHERE LastSeen <= DATEADD(MINUTE, -20, GETUTCDATE())"
                ' Removes every connection row, for any principal and machine, whose LastSeen is
                ' 20 minutes or more in the past. For example, a row last seen at 10:00 UTC is
                ' deleted by any login call at or after 10:20. A program that stays connected must
                ' refresh LastSeen more often than that, as Heartbeat does.
                Using deletePeopleCommand As DbCommand = GetNewCommand(deletePeopleQuery, connection, 90)
                    deletePeopleCommand.ExecuteNonQuery()
                End Using

                '' we also reset all the details for the licensing - cloned from loginDialog.Designer:CheckExpiredLicences
                Dim updateLicencesQuery As String = "UPDATE AvailableLicenses SET Owner_ID = NULL, Workstation = NULL, SoftwareName = NULL, DateAssigned = NULL FROM AvailableLicenses AL LEFT OUTER JOIN SoftwareConnections SC ON SC.PrincipalID = AL.Owner_ID AND SC.MachineName = AL.Workstation AND SC.SoftwareName = AL.SoftwareName WHERE SC.PrincipalID IS NULL AND AL.LicenseType IN (0, 1, 9, 10, 11)"
                ' Frees licences whose owner, workstation and software name no longer match any
                ' SoftwareConnections row. It only touches the licence types listed in the query,
                ' and other types keep their owner. Running this after the stale-row delete is
                ' what lets licences held by lapsed connections be reclaimed.
                Using updateLicencesCommand As DbCommand = GetNewCommand(updateLicencesQuery, connection, 90)
                    updateLicencesCommand.ExecuteNonQuery()
                End Using

                '' remove Failed Login Attempts
                Dim deleteFailedAttemptsQuery As String = "DELETE FROM FailedLoginAttempts WHERE GETUTCDATE() >= DATEADD(MINUTE, NumberOfAttempts + 5, LastLockedOut) OR LastLockedOut IS NULL"
                ' A lockout is kept for NumberOfAttempts + 5 minutes after LastLockedOut. With 3
                ' attempts locked out at 10:00 UTC, the row is deleted by the first call at or
                ' after 10:08. Rows with no LastLockedOut are removed on every call.
                Using deleteFailedAttemptsCommand As DbCommand = GetNewCommand(deleteFailedAttemptsQuery, connection, 90)
                    deleteFailedAttemptsCommand.ExecuteNonQuery()
                End Using

                '' only ONE check for key users if we're actually not in the front end...
                Dim checkQuery2 As String = "SELECT * FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName <> @MachineName AND SoftwareName = @SoftwareName"
                ' Same principal and software name on a different machine. Any such row, including
                ' one that another machine refreshed moments ago, makes the method return Yes.
                Using checkCommand As DbCommand = GetNewCommand(checkQuery2, connection, 90)
                    checkCommand.Parameters.Add(principalIDParameter)
                    checkCommand.Parameters.Add(machineNameParameter)
                    checkCommand.Parameters.Add(softwareNameParameter)

                    Using rdr As DbDataReader = checkCommand.ExecuteReader
                        If rdr.HasRows Then
                            status = ReturnStatus.Yes
                        End If
                    End Using

                    checkCommand.Parameters.Clear()
                End Using

            End Using

            ' The system transaction is written after the login connection has been disposed. The
            ' first argument is 15 here and 16 in the logout branch.
            If addSystemTransaction Then SystemTransaction.InsertNew(15, ObjectType.SoftwareConnection, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Else
            ' Unlike the login branch, logout opens through GetNewConnection rather than
            ' GetNewConnectionNoSQLServerCheck. It deletes only this machine's row, leaving stale
            ' rows, licences and failed logins for the next login call.
            Using connection As DbConnection = GetNewConnection() ''this is not possible when core services cannot make a connection
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return ReturnStatus.NoDatabaseConnection
                End Try

                Dim insertUpdateQuery As String
                insertUpdateQuery = "DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"

                Using insertUpdateCommand As DbCommand = GetNewCommand(insertUpdateQuery, connection, 90)

                    insertUpdateCommand.Parameters.Add(principalIDParameter)
                    insertUpdateCommand.Parameters.Add(machineNameParameter)
                    insertUpdateCommand.Parameters.Add(softwareNameParameter)

                    insertUpdateCommand.ExecuteNonQuery()
                End Using
            End Using

            If addSystemTransaction Then SystemTransaction.InsertNew(16, ObjectType.SoftwareConnection, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Return status
    End Function

    ''' <summary>
    ''' Returns Yes when SoftwareConnections has at least one row with the fixed software name in
    ''' the query, on any machine and for any principal, and No when it has none. Returns
    ''' NoDatabaseConnection when CanConnect is False or the open fails. Rows disappear only through
    ''' logout or the 20-minute stale delete in UpdateConnectionStatus. Until that delete runs, an
    ''' agent that stopped without logging out still counts as running.
    ''' </summary>
    Public Shared Function IsAgentRunning() As ReturnStatus

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return ReturnStatus.NoDatabaseConnection

        Dim status As ReturnStatus = ReturnStatus.No

        Dim checkQuery As String = "SELECT * FROM SoftwareConnections WHERE SoftwareName = 'Aurora Agent'" '' could add machine name if necessary
        Using connection As DbConnection = GetNewConnection
            Using checkCommand As DbCommand = GetNewCommand(checkQuery, connection, 90)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return ReturnStatus.NoDatabaseConnection
                End Try

                Using rdr As DbDataReader = checkCommand.ExecuteReader
                    If rdr.HasRows Then
                        If rdr.Read Then
                            status = ReturnStatus.Yes
                        End If
                    End If
                End Using
            End Using
        End Using

        Return status
    End Function

#End Region

#Region "Escalations"

    ''' <summary>
    ''' This walks every alarm with Status N or H whose device has active transaction settings with
    ''' escalations for the alarm's transaction type. For each escalation row that is inside its
    ''' time zone, it fires auxiliary outputs and e-mails whose interval has passed, then records
    ''' when they were sent.
    ''' </summary>
    Public Shared Function HasNewEscalations() As Boolean
        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return False

        ' The interval test starts from here: the last recorded send time when there is one,
        ' otherwise the alarm's own DateTime.
        Dim escalationTime As DateTime
        Dim utcNow As DateTime

        Dim atAlarmTimeZone As Boolean
        Dim sent As Boolean
        Dim success As Boolean
        ' alarmTimeZone holds the UTC moment a send happened and is the value written to the
        ' LastSend columns that are updated. It is Nothing until a send succeeds for the current
        ' alarm row.
        Dim alarmTimeZone As Nullable(Of DateTime)

        ' set up the nullable date time
        alarmTimeZone = Nothing

        Using connection As DbConnection = GetNewConnection(True)
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            End Try

            Using baseCommand As DbCommand = GetNewCommand(90)

                ' Produces one row per alarm and matching escalation. A device transaction matches
                ' when its Device_ID is the alarm's AccessType_ID itself or the door that contains
                ' that reader. dtType is the same DeviceTransaction row, joined on ID, filtered to
                ' the alarm's TransType. Only alarms with Status N or H whose transaction settings
                ' are Active qualify, and they are handled in TransNumber order.
                baseCommand.CommandText = "SELECT Alarm.*, dtDevice.*, " _
                                        & "tse.Escalation_ID " _
                                        & "FROM Alarm " _
                                        & "INNER JOIN DeviceTransaction dtDevice " _
                                        & "ON (dtDevice.Device_ID = (SELECT Door.ID " _
                                        & "FROM Door " _
                                        & "INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID  " _
                                        & "INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID  " _
                                        & "WHERE Reader.ID = Alarm.AccessType_ID) " _
                                        & "OR dtDevice.Device_ID = Alarm.AccessType_ID) " _
                                        & "INNER JOIN DeviceTransaction dtType " _
                                        & "ON dtType.ID = dtDevice.ID AND dtType.TransactionType = Alarm.TransType " _
                                        & "INNER JOIN TransactionSettings ts " _
                                        & "ON ts.ID = dtDevice.TransactionSettings_ID " _
                                        & "INNER JOIN TransactionSettingsEscalations tse " _
                                        & "ON tse.TransactionSettings_ID = dtDevice.TransactionSettings_ID " _
                                        & "WHERE (Alarm.Status = 'N' OR Alarm.Status = 'H') " _
                                        & "AND ts.Active = 1 " _
                                        & "ORDER BY Alarm.TransNumber"

                baseCommand.Connection = connection

                Using returnCommand As DbDataReader = baseCommand.ExecuteReader
                    ' The method returns True whenever the query finds any qualifying alarm,
                    ' whether or not anything is sent, and False when it finds none.
                    If returnCommand.HasRows Then

                        While returnCommand.Read()

                            ' These flags are reset once per alarm row. sent is also reset at the
                            ' start of each auxiliary-output check.
                            atAlarmTimeZone = False
                            sent = False
                            alarmTimeZone = Nothing
                            success = False

                            ' EscalationStatus is joined by Escalation_ID, so last-send times are
                            ' kept per escalation rather than per alarm. Every alarm that reaches
                            ' the same escalation reads and advances the same stamps.
                            Using escalationCommand As DbCommand = GetNewCommand("SELECT * FROM Escalation INNER JOIN EscalationStatus on Escalation.ID = EscalationStatus.Escalation_ID WHERE Escalation.ID = @ID", connection, 90)

                                escalationCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, returnCommand("Escalation_ID")))

                                Using escalationResult As DbDataReader = escalationCommand.ExecuteReader
                                    If escalationResult.HasRows Then
                                        While escalationResult.Read()

                                            '' have to do the time zone check once per row returned
                                            '' because there are two clauses against it
                                            If escalationResult("TimeZone_ID") = TimeZone.AllDayTimeZoneID Then
                                                atAlarmTimeZone = True
                                            Else
                                                ' Outside the all-day zone, the panel's current
                                                ' TimeZoneStatus decides. The result is inverted
                                                ' when DuringTimeZone is False; see
                                                ' GetTimeZoneStatus.
                                                atAlarmTimeZone = GetTimeZoneStatus(returnCommand("Panel_ID"), escalationResult("TimeZone_ID"), escalationResult("DuringTimeZone"), connection)
                                            End If

                                            If atAlarmTimeZone Then

                                                ' Local now converted to UTC. It is taken once per
                                                ' escalation row and used for both the output test
                                                ' and the e-mail interval test.
                                                utcNow = System.TimeZone.CurrentTimeZone.ToUniversalTime(DateTime.Now)

                                                '' check for auxiliary outputs
                                                If Not IsDBNull(escalationResult("AuxiliaryOutputTime")) Then

                                                    sent = False

                                                    ' Every auxiliary output linked to the escalation is
                                                    ' tested against the same interval. sent ends up
                                                    ' holding the result of the last
                                                    ' CreateAuxiliaryOutputFlipOffRelayPackage call made
                                                    ' in this loop, and stays False when no output is
                                                    ' due.
                                                    Using getOutputsCommand As DbCommand = GetNewCommand(90)
                                                        getOutputsCommand.CommandText = "SELECT EscalationOutputs.*, AuxiliaryOutput.Panel_ID, AuxiliaryOutput.Number FROM EscalationOutputs INNER JOIN AuxiliaryOutput ON EscalationOutputs.AuxiliaryOutput_ID = AuxiliaryOutput.ID WHERE Escalation_ID = @Escalation_ID"
                                                        getOutputsCommand.Parameters.Add(CreateParameterWithValue("@Escalation_ID", DbDataType.UniqueIdentifier, 16, returnCommand("Escalation_ID")))
                                                        getOutputsCommand.Connection = connection

                                                        Using outputsResult As DbDataReader = getOutputsCommand.ExecuteReader
                                                            If outputsResult.HasRows Then
                                                                While outputsResult.Read()

                                                                    If IsDBNull(escalationResult("AuxiliaryOutputLastSend")) Then
                                                                        escalationTime = returnCommand("DateTime")
                                                                    Else
                                                                        escalationTime = escalationResult("AuxiliaryOutputLastSend")
                                                                    End If

                                                                    ' The interval is set in minutes and compared in
                                                                    ' whole seconds. With AuxiliaryOutputTime 5 and an
                                                                    ' alarm at 10:00:00 UTC with no previous send,
                                                                    ' 10:04:59 gives 299, which is below 300, so nothing
                                                                    ' fires; 10:05:00 gives 300 and the output fires.
                                                                    ' After a send the test measures from
                                                                    ' AuxiliaryOutputLastSend, so the output repeats
                                                                    ' every 5 minutes while the alarm stays N or H.
                                                                    If DateDiff(DateInterval.Second, escalationTime, utcNow) >= (escalationResult("AuxiliaryOutputTime") * 60) Then
                                                                        ' turn it on here
                                                                        sent = Comms.CreateAuxiliaryOutputFlipOffRelayPackage(outputsResult("AuxiliaryOutput_ID"), outputsResult("Number"), returnCommand("Site_ID"), outputsResult("Panel_ID"))
                                                                    End If
                                                                End While
                                                            End If
                                                        End Using
                                                    End Using

                                                    ' Only a True result produces a timestamp, which is
                                                    ' written to AuxiliaryOutputLastSend below.
                                                    If sent Then
                                                        alarmTimeZone = DateTime.UtcNow
                                                    End If

                                                End If

                                                ' check for e-mail
                                                If Not IsDBNull(escalationResult("EmailTime")) Then

                                                    ' E-mails follow the same interval rule as the
                                                    ' outputs, using EmailTime and EmailLastSend.
                                                    If IsDBNull(escalationResult("EmailLastSend")) Then
                                                        escalationTime = returnCommand("DateTime")
                                                    Else
                                                        escalationTime = escalationResult("EmailLastSend")
                                                    End If

                                                    If DateDiff(DateInterval.Second, escalationTime, utcNow) >= (escalationResult("EmailTime") * 60) Then
                                                        ' An exception from SendEscalation is swallowed and
                                                        ' leaves success as it was. In that case
                                                        ' EmailLastSend is not stamped, and the e-mail is
                                                        ' tried again on the next pass. When no SMTP host
                                                        ' exists, SendEscalation returns True, so the stamp
                                                        ' still advances and the next attempt waits a full
                                                        ' interval.
                                                        Try
                                                            ' send email here.
                                                            success = SendEscalation(escalationResult("Email"), returnCommand("Site_ID"), returnCommand("Panel_ID"), returnCommand("DeviceType"), returnCommand("AccessType_ID"), returnCommand("TransactionType"), returnCommand("DateTime"), connection)
                                                            alarmTimeZone = DateTime.UtcNow
                                                        Catch ex As Exception

                                                        End Try
                                                    End If
                                                End If

                                                '' update the escalation status info
                                                If sent Or success Then

                                                    Using updateEscalation As DbCommand = GetNewCommand(90)

                                                        ' The SET list depends on which sends happened. An
                                                        ' output alone gives AuxiliaryOutputLastSend =
                                                        ' @AuxiliaryOutputLastSend, an e-mail alone gives
                                                        ' EmailLastSend = @EmailLastSend, and both join the
                                                        ' two with a comma. Both columns take the same
                                                        ' alarmTimeZone value.
                                                        Dim updateEscalationSQL As New StringBuilder("UPDATE EscalationStatus SET ")

                                                        If sent Then
                                                            updateEscalationSQL.Append("AuxiliaryOutputLastSend = @AuxiliaryOutputLastSend")
                                                            updateEscalation.Parameters.Add(CreateParameterWithValue("@AuxiliaryOutputLastSend", DbDataType.DateTime, 8, alarmTimeZone))
                                                        End If

                                                        If success Then
                                                            If sent Then updateEscalationSQL.Append(", ")
                                                            updateEscalationSQL.Append("EmailLastSend = @EmailLastSend")
                                                            updateEscalation.Parameters.Add(CreateParameterWithValue("@EmailLastSend", DbDataType.DateTime, 8, alarmTimeZone))
                                                        End If

                                                        updateEscalationSQL.Append(" WHERE Escalation_ID = @Escalation_ID")

                                                        ' The update targets the escalation's status rows,
                                                        ' not the alarm, matching the per-escalation stamps
                                                        ' read above.
                                                        updateEscalation.Parameters.Add(CreateParameterWithValue("@Escalation_ID", DbDataType.UniqueIdentifier, 16, returnCommand("Escalation_ID")))

                                                        updateEscalation.CommandText = updateEscalationSQL.ToString
                                                        updateEscalation.Connection = connection

                                                        updateEscalation.ExecuteNonQuery()
                                                    End Using

                                                End If
                                            End If
                                        End While
                                    End If
                                End Using
                            End Using
                        End While
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Reads the panel's Status for the time zone from TimeZoneStatus. If several rows match, the
    ''' last one read wins; with no row the status counts as False. duringTimeZone True returns that
    ''' status as it is and False returns its negation, so a missing row skips a during-zone rule
    ''' but allows an outside-zone rule. It runs on the caller's open connection and leaves it open.
    ''' </summary>
    Private Shared Function GetTimeZoneStatus(ByVal panelID As Guid,
                                              ByVal timeZoneID As Guid,
                                              ByVal duringTimeZone As Boolean,
                                              ByVal connection As DbConnection) As Boolean

        Dim query As String
        Dim atTimeZone As Boolean = False

        query = "SELECT * FROM TimeZoneStatus WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID"

        Using getStatusCommand As DbCommand = GetNewCommand(query, connection, 90)
            getStatusCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, panelID))
            getStatusCommand.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, timeZoneID))

            Using getStatusResult As DbDataReader = getStatusCommand.ExecuteReader
                If getStatusResult.HasRows Then
                    While getStatusResult.Read()
                        atTimeZone = getStatusResult("Status")
                    End While
                End If
            End Using
        End Using

        If duringTimeZone Then
            Return atTimeZone
        Else
            Return Not atTimeZone
        End If

    End Function

    ''' <summary>
    ''' Sends one escalation e-mail and returns True. It also returns True when no SMTP host is
    ''' configured, in which case nothing is sent. Exceptions from the name lookups or the send
    ''' reach the caller. The subject is the translated transaction type, the device name and a
    ''' fixed resource label. The body lists event, alarm time, device, panel and site, one per
    ''' line, with names looked up on the caller's connection.
    ''' </summary>
    Private Shared Function SendEscalation(ByVal addressTo As String,
                                           ByVal siteID As Guid,
                                           ByVal panelID As Guid,
                                           ByVal devType As Integer,
                                           ByVal deviceID As Guid,
                                           ByVal transType As TransactionType,
                                           ByVal alarmTime As DateTime,
                                           ByVal connection As DbConnection) As Boolean

        '' if there is no SMTP host, then why are we even bothering?
        If Not SMTP.HostExists(connection) Then Return True

        Dim deviceName As String

        ' The transaction type is translated by passing its enum member name to the resource
        ' lookup.
        Dim escalationTypeText As String = GetEnumResource(transType.ToString)

        deviceName = Device.GetName(devType, deviceID, connection)

        ' Only one separator is used per string: a comma if the string contains any comma,
        ' otherwise a semicolon. So both "a;b" and "a,b" give two addresses. SendReport,
        ' SendEmailConfirmation and CheckEmailActions repeat the same rule.
        Dim delim As Char = If(addressTo.Contains(","), ","c, ";"c)
        Dim [to]() As String = addressTo.Split(delim)

        Dim mailSubject As String = String.Format("{0} - {1} ({2})", escalationTypeText, deviceName, GetResource("AuroraEventEscalation"))

        ' Placeholder {0} is the newline, so {1} to {11} form label and value pairs. The date pair
        ' adds the panel-UTC label in parentheses, showing alarmTime as stored.
        Dim mailBody As String = String.Format("{1}: {2} {0}{3}: {4} ({5}){0}{6}: {7}{0}{8}: {9}{0}{10}: {11}",
                                                      System.Environment.NewLine,
                                                      GetResource("Event1"),
                                                      escalationTypeText,
                                                      GetResource("EventDate"),
                                                      alarmTime,
                                                      GetResource("PanelTimeUTC"),
                                                      GetResource("Device"),
                                                      deviceName,
                                                      GetResource("ACU"),
                                                      Panel.GetName(panelID, connection),
                                                      GetResource("Site"),
                                                      Site.GetName(siteID, connection))

        SMTP.SendEmail([to], mailSubject, mailBody)

        Return True

    End Function

#End Region

#Region "E-mail"

    ''' <summary>
    ''' Attaches the report stream and mails it to every address in addressTo. Any format other than
    ''' csv gets a .pdf extension. For a report named Daily in csv, the attachment is Daily.csv, and
    ''' the body is the PleaseFindAttached text, the task name, then " - Daily.csv". emailSubject is
    ''' used as given. MakeAlarmWatchReport and MakeTotalPeopleByHourReport rewind their streams to
    ''' position 0 before calling.
    ''' </summary>
    Private Shared Sub SendReport(ByVal ms As MemoryStream,
                                  ByVal addressTo As String,
                                  ByVal taskName As String,
                                  ByVal reportName As String,
                                  ByVal emailSubject As String,
                                  ByVal fileFormat As Enums.ReportFormat)

        Dim ext As String = String.Empty

        If fileFormat = Enums.ReportFormat.csv Then
            ext = ".csv"
        Else
            ext = ".pdf"
        End If

        Dim msAttach As Attachment = New Attachment(ms, reportName & ext)

        Dim delim As Char = If(addressTo.Contains(","), ","c, ";"c)
        Dim [to]() As String = addressTo.Split(delim)

        Dim mailBody As String = String.Format("{0} {1} - {2}{3}",
                                                GetResource("PleaseFindAttached"),
                                                taskName,
                                                reportName,
                                                ext)

        SMTP.SendEmail([to], emailSubject, mailBody, msAttach)

    End Sub

    ''' <summary>
    ''' Sends a plain e-mail without an attachment, used for scheduled backup success and failure
    ''' notices. Addresses are split by the same single-separator rule as SendEscalation.
    ''' </summary>
    Private Shared Sub SendEmailConfirmation(ByVal addressTo As String,
                                             ByVal mailSubject As String,
                                             ByVal mailBody As String)

        '' probs not necessary, but just in case we every have multiple addresses to send reports to...
        Dim delim As Char = If(addressTo.Contains(","), ","c, ";"c)
        Dim [to]() As String = addressTo.Split(delim)
        SMTP.SendEmail([to], mailSubject, mailBody)
    End Sub

#End Region

#Region "Get And Process Transactions"

    ''' <summary>
    ''' Returns the highest Alarm.TransNumber. It returns 0 when the table is empty (MAX gives
    ''' NULL), when CanConnect is False or when the open fails. The result seeds the cursor passed
    ''' by reference to ProcessNewTransactions. A 0 makes the next call there read every alarm whose
    ''' Status is not D or R.
    ''' </summary>
    Public Shared Function GetMaxTransactionNumber() As Long

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return 0

        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand("SELECT MAX(TransNumber) AS MaxTrans FROM Alarm", connection, 90)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return 0
                End Try

                Using rdr As DbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        While rdr.Read()
                            ' MAX without GROUP BY always yields exactly one row, so this returns
                            ' on the first Read.
                            Return If(IsDBNull(rdr("MaxTrans")), 0, rdr("MaxTrans"))
                        End While
                    End If
                End Using
            End Using
        End Using

        Return 0

    End Function

    ''' <summary>
    ''' Reads alarms newer than maxTransactionNumber, excluding Status D and R. For each one it
    ''' collects the Command of every command action of its active transaction settings whose time
    ''' zone currently applies. When an SMTP host exists, it also sends matching e-mail actions and
    ''' handles the alarm-watch trigger. maxTransactionNumber is advanced by reference to each row's
    ''' TransNumber in ascending order and ends at the highest read. Returns Nothing when the
    ''' database is unavailable and an empty list when nothing qualifies.
    ''' </summary>
    Public Shared Function ProcessNewTransactions(ByRef maxTransactionNumber As Long) As List(Of String)

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return Nothing

        Dim dt As New DataTable

        Dim listOfAlarmSettings As New List(Of String)

        '' now we want to get any new transactions...
        Dim getNewTransactionsQuery As String
        ' NOLOCK reads without waiting on locks, so rows other sessions have not yet committed can
        ' be seen. Ordering by TransNumber is what lets the cursor below finish on the largest
        ' value.
        getNewTransactionsQuery = "SELECT * FROM Alarm WITH (NOLOCK) WHERE [Status] NOT IN ('D', 'R') AND TransNumber > @TransNumber ORDER BY TransNumber"

        Dim doEmail As Boolean = False

        Using connection As DbConnection = GetNewConnection(True)
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            Using getNewTransactionsCommand As DbCommand = GetNewCommand(getNewTransactionsQuery, connection, 90)

                getNewTransactionsCommand.Parameters.Add(CreateParameterWithValue("@TransNumber", DbDataType.Long, maxTransactionNumber))


                ' The whole batch is loaded into a DataTable first, so the reader is closed before
                ' the per-row commands run on the same connection.
                Using da As DbDataAdapter = GetNewDataAdapter(getNewTransactionsCommand, 90)
                    da.Fill(dt)
                End Using

            End Using

            If dt.Rows.Count > 0 Then

                ' SMTP host presence is checked once per batch. It gates both CheckEmailActions
                ' and CheckAlarmWatch, so without a host, AlarmWatchRun rows are neither created
                ' nor reset here.
                If SMTP.HostExists(connection) Then doEmail = True

                For Each r As DataRow In dt.Rows

                    ' Assigned before any per-row work, so the cursor moves past this row even
                    ' when it has no transaction settings.
                    maxTransactionNumber = (r("TransNumber"))
                    Dim trans_ID As Guid = Guid.Empty

                    Using command As DbCommand = GetNewCommand(90)

                        Dim getDeviceTransID As String = "SELECT DeviceTransaction.TransactionSettings_ID FROM DeviceTransaction INNER JOIN TransactionSettings ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID "

                        ' Without an AccessType_ID the alarm is matched by its Panel_ID; otherwise
                        ' the device itself or the door holding that reader is matched. When
                        ' several settings rows match, only the first one read is used.
                        If IsDBNull(r("AccessType_ID")) Then
                            getDeviceTransID += "WHERE DeviceTransaction.Device_ID = @Device_ID "
                            command.Parameters.Add(CreateParameterCheckValue("@Device_ID", DbDataType.UniqueIdentifier, r("Panel_ID")))
                        Else
                            getDeviceTransID += "WHERE DeviceTransaction.Device_ID IN (@Device_ID, " & _
                                                "   (SELECT Door.ID " & _
                                                "    FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " & _
                                                "    INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " & _
                                                "    WHERE Reader.ID = @Device_ID)) "
                            command.Parameters.Add(CreateParameterCheckValue("@Device_ID", DbDataType.UniqueIdentifier, r("AccessType_ID")))
                        End If

                        getDeviceTransID += "AND DeviceTransaction.TransactionType = @TransactionType AND TransactionSettings.Active = 1"

                        command.CommandText = getDeviceTransID
                        command.Connection = connection

                        command.Parameters.Add(CreateParameterCheckValue("@TransactionType", DbDataType.Int, r("TransType")))

                        Using rdrDeviceTrans As DbDataReader = command.ExecuteReader
                            If rdrDeviceTrans.HasRows Then
                                If rdrDeviceTrans.Read() Then
                                    trans_ID = rdrDeviceTrans("TransactionSettings_ID")
                                End If
                            End If
                        End Using

                    End Using

                    ' Guid.Empty means no active settings were found for this device and
                    ' transaction type, so no commands or e-mail actions are produced. The
                    ' alarm-watch check below still runs.
                    If trans_ID <> Guid.Empty Then

                        Dim getActionsQuery As String = "SELECT CommandAction.TimeZone_ID, CommandAction.DuringTimeZone, CommandAction.Command " & _
                                                        "FROM CommandAction " & _
                                                        "INNER JOIN TransactionSettingsCommandActions " & _
                                                        "ON TransactionSettingsCommandActions.CommandAction_ID = CommandAction.ID " & _
                                                        "WHERE TransactionSettingsCommandActions.TransactionSettings_ID = @TransactionSettings_ID"

                        Using getActionsCommand As DbCommand = GetNewCommand(getActionsQuery, connection, 90)
                            getActionsCommand.Parameters.Add(CreateParameterWithValue("@TransactionSettings_ID", DbDataType.UniqueIdentifier, trans_ID))

                            Using getActionsResults As DbDataReader = getActionsCommand.ExecuteReader
                                If getActionsResults.HasRows Then
                                    While getActionsResults.Read()

                                        Dim atAlarmTimeZone As Boolean = False

                                        ' Commands with the all-day time zone are always included;
                                        ' the others depend on GetTimeZoneStatus for the alarm's
                                        ' panel. The same Command text can appear more than once
                                        ' in the returned list.
                                        If getActionsResults("TimeZone_ID") = TimeZone.AllDayTimeZoneID Then
                                            atAlarmTimeZone = True
                                        Else
                                            atAlarmTimeZone = GetTimeZoneStatus(r("Panel_ID"), getActionsResults("TimeZone_ID"), getActionsResults("DuringTimeZone"), connection)
                                        End If

                                        If atAlarmTimeZone Then
                                            listOfAlarmSettings.Add(getActionsResults("Command"))
                                        End If
                                    End While
                                End If
                            End Using
                        End Using

                        If doEmail Then
                            CheckEmailActions(r, trans_ID, connection)
                        End If

                    End If

                    If doEmail Then CheckAlarmWatch(r, connection)

                Next
            End If

            Return listOfAlarmSettings

        End Using

    End Function

    ''' <summary>
    ''' Sends one e-mail per e-mail action row of the transaction settings, after a per-row
    ''' time-zone check against the alarm's panel. With no Credential_ID, every action of the
    ''' settings is used. With a credential, the UNION takes actions whose listed people hold that
    ''' credential, plus actions with no people listed. An action restricted to other people is
    ''' skipped. The message is built from the alarm row's own columns and may carry the person's
    ''' default picture.
    ''' </summary>
    Private Shared Sub CheckEmailActions(ByVal drAlarm As DataRow, ByVal transactionSettingsID As Guid, ByVal conn As DbConnection)

        Dim imgExt As ImageExtension
        Dim atTimeZone As Boolean
        Dim query As String = String.Empty

        Using emailActionCommand As DbCommand = GetNewCommand(90)

            If IsDBNull(drAlarm("Credential_ID")) Then
                query = "SELECT DISTINCT EmailAction.*, NULL " & _
                        "FROM EmailAction " & _
                        "INNER JOIN TransactionSettingsEmailActions ON TransactionSettingsEmailActions.EmailAction_ID = EmailAction.ID " & _
                        "WHERE TransactionSettingsEmailActions.TransactionSettings_ID = @TransactionSettings_ID"
            Else
                query = "SELECT DISTINCT EmailAction.*, " & _
                                        " EmailActionPeople.Person_ID " & _
                                        "FROM EmailAction " & _
                                        "INNER JOIN TransactionSettingsEmailActions ON TransactionSettingsEmailActions.EmailAction_ID = EmailAction.ID " & _
                                        "INNER JOIN EmailActionPeople ON EmailActionPeople.EmailAction_ID = EmailAction.ID " & _
                                        "INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = EmailActionPeople.Person_ID " & _
                                        "WHERE TransactionSettingsEmailActions.TransactionSettings_ID = @TransactionSettings_ID " & _
                                        "AND PersonCredentials.Credential_ID = @Credential_ID " & _
                                        "UNION " & _
                                        "SELECT DISTINCT EmailAction.*, " & _
                                        "EmailActionPeople.Person_ID  " & _
                                        "FROM EmailAction " & _
                                        "INNER JOIN TransactionSettingsEmailActions ON TransactionSettingsEmailActions.EmailAction_ID = EmailAction.ID " & _
                                        "LEFT JOIN EmailActionPeople ON EmailActionPeople.EmailAction_ID = EmailAction.ID " & _
                                        "WHERE TransactionSettingsEmailActions.TransactionSettings_ID = @TransactionSettings_ID " & _
                                        "AND EmailActionPeople.Person_ID IS NULL"

                ' @Credential_ID is only added for the credential query. @TransactionSettings_ID
                ' appears in both halves of the UNION and is bound once by name.
                emailActionCommand.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, drAlarm("Credential_ID")))

            End If

            emailActionCommand.Parameters.Add(CreateParameterWithValue("@TransactionSettings_ID", DbDataType.UniqueIdentifier, transactionSettingsID))
            emailActionCommand.Connection = conn
            '' have to substitute here due to parameters conflicting which identical command
            emailActionCommand.CommandText = query

            Using emailActionResult As DbDataReader = emailActionCommand.ExecuteReader
                If emailActionResult.HasRows Then

                    While emailActionResult.Read()

                        atTimeZone = False

                        '' have to check the timezone individually for each person in the list
                        If emailActionResult("TimeZone_ID") = TimeZone.AllDayTimeZoneID Then
                            atTimeZone = True
                        Else
                            atTimeZone = GetTimeZoneStatus(drAlarm("Panel_ID"), emailActionResult("TimeZone_ID"), emailActionResult("DuringTimeZone"), conn)
                        End If

                        If atTimeZone Then

                            Dim deviceName As String

                            Dim subject As String

                            Dim addressTo() As String
                            Dim body As String

                            Dim personSpecifier As String = String.Empty

                            ' Person and credential lines appear only when their columns are not
                            ' NULL. A missing given name or surname drops the whole person line.
                            If Not IsDBNull(drAlarm("GivenName")) AndAlso Not IsDBNull(drAlarm("Surname")) Then
                                personSpecifier = String.Format("{0}: {1} {2}{3}",
                                                                GetResource("Person"),
                                                                drAlarm("GivenName"),
                                                                drAlarm("Surname"),
                                                                Environment.NewLine)
                            End If

                            Dim credentialSpecifier As String = String.Empty

                            If Not IsDBNull(drAlarm("Credential_Number")) Then
                                ' Dots are removed from the credential number, so 12.3456 becomes
                                ' 123456, and the line is followed by a blank line.
                                credentialSpecifier = String.Format("{0}: {1}{2}{2}",
                                                                    GetResource("Credential"),
                                                                    drAlarm("Credential_Number").ToString.Replace(".", ""),
                                                                    Environment.NewLine)
                            End If

                            Dim transactionSpecifier As String

                            Dim transactionName As String = Transaction.GetDescription(drAlarm("TransType").ToString)

                            deviceName = String.Empty
                            ' The device name prefers the alarm's Location text, then a lookup by
                            ' DeviceType and AccessType_ID. With neither, the subject and body
                            ' show an empty device name.
                            If Not IsDBNull(drAlarm("Location")) Then
                                deviceName = drAlarm("Location")
                            ElseIf Not IsDBNull(drAlarm("DeviceType")) AndAlso Not IsDBNull(drAlarm("AccessType_ID")) Then
                                deviceName = Device.GetName(drAlarm("DeviceType"), drAlarm("AccessType_ID"), conn)
                            End If

                            transactionSpecifier = String.Format("{0}: {1}{2}", GetResource("Transaction"), transactionName, Environment.NewLine)

                            ' The alarm time goes through ConvertDateFromUTCDate for display. It
                            ' is labelled with the machine's standard time zone name, which
                            ' TimeZone.StandardName gives even while daylight saving is in effect.
                            Dim dateSpecifier As String = String.Format("{0}: {1} ({2}){3}",
                                                                         GetResource("Date1"),
                                                                         ConvertDateFromUTCDate(drAlarm("DateTime")),
                                                                         System.TimeZone.CurrentTimeZone.StandardName,
                                                                         Environment.NewLine)

                            Dim deviceSpecifier As String = String.Format("{0}: {1}{2}",
                                                                           GetResource("Device"),
                                                                           deviceName,
                                                                           Environment.NewLine)

                            Dim panelSpecifier As String = String.Format("{0}: {1}{2}",
                                                                          GetResource("ACU"),
                                                                          Panel.GetName(drAlarm("Panel_ID"), conn),
                                                                          Environment.NewLine)

                            Dim siteSpecifier As String = String.Format("{0}: {1}{2}",
                                                                         GetResource("Site"),
                                                                         Site.GetName(drAlarm("Site_ID"), conn),
                                                                         Environment.NewLine)

                            ' Section order is fixed: person, credential, transaction, date,
                            ' device, panel, site, each ending in a newline.
                            body = String.Format("{0}{1}{2}{3}{4}{5}{6}", personSpecifier, credentialSpecifier, transactionSpecifier, dateSpecifier, deviceSpecifier, panelSpecifier, siteSpecifier)

                            Dim delim As Char = If(emailActionResult("Email").Contains(","), ","c, ";"c)
                            addressTo = emailActionResult("Email").Split(delim)

                            subject = String.Format("{0} - {1} ({2})", transactionName, deviceName, GetResource("EmailAction"))

                            Dim att As Attachment = Nothing

                            ' A picture is attached only when the alarm row names a person and the
                            ' action's SendPicture is set. The image is the person's default one;
                            ' if several are flagged default, the last row read wins.
                            If Not IsDBNull(drAlarm("Person_ID")) AndAlso emailActionResult("SendPicture") Then

                                Dim imageBytes As Byte() = Nothing
                                Dim getImageQuery As String = "SELECT Contents, Extension FROM ValvivioImage INNER JOIN ImageLookup ON ImageLookup.ValvivioImage_ID = ValvivioImage.ID WHERE ImageLookup.ObjectID = @Person_ID AND ImageLookup.[Default] = 1"
                                Using getImageCommand As DbCommand = GetNewCommand(getImageQuery, conn, 90)

                                    getImageCommand.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, drAlarm("Person_ID")))

                                    Using getImageResult As DbDataReader = getImageCommand.ExecuteReader
                                        If getImageResult.HasRows Then
                                            While getImageResult.Read()
                                                imageBytes = getImageResult("Contents")
                                                imgExt = getImageResult("Extension")
                                            End While
                                        End If
                                    End Using
                                End Using

                                If imageBytes IsNot Nothing Then

                                    Dim imageFormat As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png

                                    ' When GetImageFormat returns Nothing, the format falls back
                                    ' to PNG. The file name is the given name, a space, the
                                    ' surname, a dot and the lower-cased format name, as in "Given
                                    ' Surname.png".
                                    imageFormat = Global.Valvivio.ValvivioImage.GetImageFormat(imgExt)

                                    If imageFormat Is Nothing Then
                                        imageFormat = System.Drawing.Imaging.ImageFormat.Png
                                    End If

                                    att = New Attachment(New MemoryStream(imageBytes), String.Format("{0} {1}.{2}", drAlarm("GivenName"), drAlarm("Surname"), imageFormat.ToString.ToLower))
                                End If

                            End If
                            If att Is Nothing Then
                                SMTP.SendEmail(addressTo, subject, body)
                            Else
                                SMTP.SendEmail(addressTo, subject, body, att)
                            End If

                        End If

                    End While

                End If

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Handles the alarm-watch trigger for alarms whose DeviceType is 3 and TransType is 4 and
    ''' ignores all others. If the site has an AlarmWatch row for this input and no AlarmWatchRun
    ''' row yet, a zero Delay sends the report at once. Every trigger that gets past the type check
    ''' then creates or resets the site's AlarmWatchRun row with this alarm's DateTime and TimesRun
    ''' 0. CheckAlarmWatchNextReportRun schedules its follow-up reports from that row.
    ''' </summary>
    Private Shared Sub CheckAlarmWatch(ByVal drAlarm As DataRow, ByVal conn As DbConnection)

        '' are we inout or parking?
        If IsDBNull(drAlarm("DeviceType")) Then Exit Sub

        If Not (drAlarm("DeviceType") = 3 And drAlarm("TransType") = 4) Then Exit Sub

        Dim populateAlarmWatchRunQuery As String
        ' The NOT EXISTS clause lets the immediate report fire only for the first trigger. A later
        ' trigger, while an AlarmWatchRun row exists, only resets that row below, which restarts
        ' the follow-up schedule from the new time.
        Dim checkAlarmWatchQuery As String = "SELECT * FROM AlarmWatch WHERE NOT EXISTS (SELECT Site_ID FROM AlarmWatchRun WHERE AlarmWatchRun.Site_ID = AlarmWatch.Site_ID) AND Site_ID = @Site_ID AND Input_ID = @Input_ID"

        Using checkAlarmWatchCommand As DbCommand = GetNewCommand(checkAlarmWatchQuery, conn, 90)

            checkAlarmWatchCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, drAlarm("Site_ID")))
            checkAlarmWatchCommand.Parameters.Add(CreateParameterWithValue("@Input_ID", DbDataType.UniqueIdentifier, drAlarm("AccessType_ID")))

            Using rdrAlarmWatch As DbDataReader = checkAlarmWatchCommand.ExecuteReader()
                If rdrAlarmWatch.HasRows Then
                    If rdrAlarmWatch.Read Then '' should always just be one row

                        ' Passing -1 as the elapsed minutes keeps the minutes suffix off the
                        ' subject, because MakeAlarmWatchReport appends it only for values above
                        ' 0.
                        If rdrAlarmWatch("Delay") = 0 Then ' if it's zero we run it now...
                            MakeAlarmWatchReport(drAlarm("Site_ID"),
                                          rdrAlarmWatch("Panel_ID"),
                                          rdrAlarmWatch("Input_ID"),
                                          rdrAlarmWatch("NotUsedReader"),
                                          rdrAlarmWatch("Direction"),
                                          rdrAlarmWatch("ActiveOnly"),
                                          rdrAlarmWatch("IncludeReportSettings"),
                                          rdrAlarmWatch("Email"),
                                          -1)
                        End If
                    End If
                End If
            End Using
        End Using

        '' if we got this far does it matter if they're in AlarmWatch...
        '' update or insert new row
        populateAlarmWatchRunQuery = "IF EXISTS (SELECT * FROM AlarmWatchRun WHERE Site_ID = @Site_ID) " & _
                                     "    UPDATE AlarmWatchRun SET TransDateTime = @TransDateTime, TimesRun = 0 WHERE Site_ID = @Site_ID " & _
                                     "ELSE " & _
                                     "    INSERT INTO AlarmWatchRun (Site_ID, TransDateTime, TimesRun) VALUES (@Site_ID, @TransDateTime, 0)"

        ' The upsert runs even when no AlarmWatch row matched above. CheckAlarmWatchNextReportRun
        ' joins to AlarmWatch by Site_ID, so such a run row is only acted on if the site has an
        ' AlarmWatch entry.
        Using addAlarmWatchCommand As DbCommand = GetNewCommand(populateAlarmWatchRunQuery, conn, 90)

            addAlarmWatchCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, drAlarm("Site_ID")))
            addAlarmWatchCommand.Parameters.Add(CreateParameterWithValue("@TransDateTime", DbDataType.DateTime, drAlarm("DateTime")))

            addAlarmWatchCommand.ExecuteNonQuery()

        End Using


    End Sub

#End Region

#Region "Scheduled Tasks"

#Region "Run Scheduled Tasks"

    ''' <summary>
    ''' Runs each task in runTasks after first stamping ScheduledTaskLastRun with newLastRun, so the
    ''' stamp is recorded even when the task then fails. A database backup sends a confirmation or
    ''' failure e-mail; on success it also removes old backups and purges events, logs and visits
    ''' according to the task's settings. A transaction report is rendered and mailed. Losing the
    ''' database exits the loop, leaving later tasks unstamped and unrun.
    ''' </summary>
    Public Shared Sub RunScheduledTasks(ByRef runTasks As List(Of RunTask), ByRef newLastRun As DateTime)

        Dim updateCheck As Integer

        Dim updateQuery As String = String.Empty

        For Each rt As RunTask In runTasks

            ''first check if db is there...
            If Not DatabaseState.CanConnect Then
                Exit Sub
            End If

            ' HasLastRun picks UPDATE for a task that already has a row and INSERT for one that
            ' does not. If the flag does not match the table, the UPDATE affects zero rows and
            ' that is reported below.
            If rt.HasLastRun Then
                updateQuery = "UPDATE ScheduledTaskLastRun SET LastRun = @LastRun WHERE ScheduledTask_ID = @ID"
            Else
                updateQuery = "INSERT INTO ScheduledTaskLastRun (ScheduledTask_ID, LastRun) VALUES (@ID, @LastRun)"
            End If

            Using updateConnection As DbConnection = GetNewConnection()
                Using updateLastRunCommand As DbCommand = GetNewCommand(updateQuery, updateConnection, 90)
                    Try
                        updateConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    updateLastRunCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, rt.ID))
                    updateLastRunCommand.Parameters.Add(CreateParameterWithValue("@LastRun", DbDataType.DateTime, 8, newLastRun))
                    updateCheck = updateLastRunCommand.ExecuteNonQuery()
                End Using
            End Using

            ' Any count other than exactly one affected row is logged as an error, but the task
            ' still runs.
            If updateCheck <> 1 Then

                If rt.Type = ScheduleType.DatabaseBackup Then
                    SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Error updating scheduled database backup time", Nothing)
                Else
                    SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ReportTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Error updating scheduled report run time", Nothing)
                End If

            End If

            Select Case rt.Type

                Case ScheduleType.DatabaseBackup

                    ' command is passed to BackupDatabase and tested afterwards. A non-empty value
                    ' is treated as a successful backup and is also handed to
                    ' DeleteDatabaseBackups. The catch clears it and keeps the exception message
                    ' in backupLocation for the failure e-mail.
                    Dim command As String = String.Empty
                    Dim backupLocation As String = String.Empty
                    Try
                        DatabaseMaintenance.BackupDatabase(command, String.Empty, False)
                    Catch ex As Exception
                        command = String.Empty
                        backupLocation = ex.Message
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        SystemTransaction.InsertNew(SystemTransactionType.FailedDatabaseBackup, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Scheduled Database Backup: " & ex.Message, Nothing)
                    End Try

                    If command <> String.Empty Then
                        Try
                            If rt.Email IsNot Nothing AndAlso SMTP.HostExists() Then SendEmailConfirmation(rt.Email, GetResource("ScheduledBackupAgent"), GetResource("ScheduledBackupHasRun") & " " & newLastRun)
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Sending e-mail for scheduled database backup: " & ex.Message, Nothing)
                        End Try

                        '' remove backups older than n days. IN CORE SERVICES!
                        Try
                            ' A DeleteDays of 0 or less keeps all backups.
                            If rt.DeleteDays > 0 Then
                                DatabaseMaintenance.DeleteDatabaseBackups(command, rt.DeleteDays)
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            SystemTransaction.InsertNew(SystemTransactionType.FailedScheduledDbBackups, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Format("Failed scheduled removal of database backups"), Nothing)
                        End Try

                        '' purge events from n days ago
                        If rt.PurgeEventsDays <> DateRange.Disabled Then
                            ' Each purge runs only after a successful backup and only when its
                            ' range is not DateRange.Disabled. Unlike the steps above, these calls
                            ' are not wrapped in Try.
                            DatabaseMaintenance.Purge(rt.PurgeEventsDays)
                        End If

                        '' purge system log from n days ago
                        If rt.PurgeLogsDays <> DateRange.Disabled Then
                            DatabaseMaintenance.PurgeSystemLog(rt.PurgeLogsDays)
                        End If

                        '' purge visits from (beyond?) n days ago
                        If rt.PurgeVisitsDays <> DateRange.Disabled Then
                            DatabaseMaintenance.PurgeVisits(rt.PurgeVisitsDays)
                        End If

                    Else
                        Try
                            If rt.Email IsNot Nothing AndAlso SMTP.HostExists() Then SendEmailConfirmation(rt.Email, GetResource("ScheduledBackupAgent"), GetResource("DatabaseBackupFailed") & ": " & Environment.NewLine & backupLocation & Environment.NewLine & GetResource("CheckWindowsEventViewer"))
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Sending e-mail for failed scheduled database backup: " & ex.Message.ToString, Nothing)
                        End Try
                    End If

                Case ScheduleType.TransactionReport

                    ' Without a mail host only this task is skipped, after its stamp above. Tasks
                    ' later in the list are still stamped and run.
                    If Not SMTP.HostExists() Then Continue For

                    '-----been added to run headless report in agent-------------
                    Dim report As TransactionReport = Nothing

                    ' Each report task stands alone: a Nothing report does nothing, and an
                    ' exception is logged, with the report name when it was loaded, without
                    ' stopping later tasks.
                    Try
                        report = TransactionReport.GetReport(rt.TransactionReportID)
                        If report IsNot Nothing Then
                            Dim ms As System.IO.MemoryStream
                            ' csv uses RunCsvReport and every other format uses RunPDFReport;
                            ' SendReport then applies the matching extension.
                            If rt.ReportFormat = ReportFormat.csv Then
                                ms = report.RunCsvReport(True)
                            Else
                                ms = report.RunPDFReport(True)
                            End If

                            SendReport(ms, rt.Email, rt.Name, report.Name, GetResource("ScheduledTransactionReportAgent"), rt.ReportFormat)
                            SystemTransaction.InsertNew(SystemTransactionType.AddReportTask, ObjectType.ReportTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Scheduled task finished - Transaction Report: " & report.Name, Nothing)
                        End If
                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                        Dim errMessage As String = String.Format("Scheduled Transaction Report: ")
                        If report IsNot Nothing Then
                            errMessage = errMessage & report.Name & Environment.NewLine
                        End If
                        errMessage &= ex.Message
                        SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ReportTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, errMessage, Nothing)
                    End Try

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Reads RunStatus for the manual backup task and returns it, or 0 when there is no row, no
    ''' database or the open fails. A value of 1, set by SetManualBackupToRun, is reset to 0 in the
    ''' same call, so each request is reported once: two calls in a row return 1, then 0.
    ''' </summary>
    Public Shared Function ManualBackupStatus() As Integer

        Dim runStatus As Integer = 0

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return runStatus

        Dim query As String = "SELECT * FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @ID"

        Using connection As DbConnection = GetNewConnection

            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return runStatus
            End Try

            Using command As DbCommand = GetNewCommand(query, connection, 90)

                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, DatabaseMaintenance.ManualBackupID))

                Using rdr As DbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        If rdr.Read Then
                            runStatus = rdr("RunStatus")
                        End If
                    End If
                End Using
            End Using

            If runStatus = 1 Then

                query = "UPDATE ScheduledTaskLastRun SET RunStatus = 0 WHERE ScheduledTask_ID = @ID"
                Using updateRunStatus As DbCommand = GetNewCommand(query, connection, 90)
                    updateRunStatus.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, DatabaseMaintenance.ManualBackupID))
                    updateRunStatus.ExecuteNonQuery()
                End Using
            End If

        End Using

        Return runStatus

    End Function

    ''' <summary>
    ''' Starts the manual backup and leaves success handling to BackupDatabase. On an exception it
    ''' passes 3 to UpdateLastManualDatabaseBackupTime, logs the error and writes a failed-backup
    ''' system transaction. It does not check CanConnect before starting.
    ''' </summary>
    Public Shared Sub RunManualBackup()

        Dim command As String = String.Empty
        Dim backupLocation As String = String.Empty

        Try
            DatabaseMaintenance.BackupDatabase(command, backupLocation, True)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            DatabaseMaintenance.UpdateLastManualDatabaseBackupTime(3)
            SystemTransaction.InsertNew(SystemTransactionType.FailedDatabaseBackup, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Manual database backup: " & ex.Message, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the RunStatus flag to 1 on the manual backup row; ManualBackupStatus later reads it and
    ''' resets it. The row must already exist. When the update affects any count other than one, an
    ''' error system transaction is written instead.
    ''' </summary>
    Public Shared Sub SetManualBackupToRun()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub
        Dim updateCheck As Integer
        Dim query As String = "UPDATE ScheduledTaskLastRun SET RunStatus = 1 WHERE ScheduledTask_ID = @ID"
        Using connection As DbConnection = GetNewConnection
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, DatabaseMaintenance.ManualBackupID))
                updateCheck = command.ExecuteNonQuery()
            End Using
        End Using

        If updateCheck <> 1 Then
            SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ScheduledTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Error updating manual database backup status", Nothing)
        End If

    End Sub

#End Region

#Region "Check AlarmWatch"

    ''' <summary>
    ''' Sends follow-up alarm-watch reports for every site that has both an AlarmWatchRun row and an
    ''' AlarmWatch row, then deletes run rows that have passed the last step. TimesRun sets how many
    ''' minutes after TransDateTime plus Delay the next report falls due: 2, 5, 10 and 20 for
    ''' TimesRun 0 to 3. A successful report increments TimesRun. A failed one leaves it unchanged,
    ''' so the same step is tried again on the next call.
    ''' </summary>
    Public Shared Sub CheckAlarmWatchNextReportRun()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        ''has the thing got an email address?
        If Not SMTP.HostExists() Then Exit Sub

        Dim getAlarmWatchQuery As String = "SELECT AlarmWatchRun.TransDateTime, AlarmWatchRun.TimesRun, AlarmWatch.* FROM AlarmWatchRun INNER JOIN AlarmWatch ON AlarmWatch.Site_ID = AlarmWatchRun.Site_ID"

        Using connection As DbConnection = GetNewConnection(True)
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using getAlarmWatchCommand As DbCommand = GetNewCommand(getAlarmWatchQuery, connection, 90)

                Using getAWResults As DbDataReader = getAlarmWatchCommand.ExecuteReader

                    If getAWResults.HasRows Then

                        While getAWResults.Read

                            ' A site left on its default alarm watch has no input, panel or e-mail to report with.
                            If IsDBNull(getAWResults("Input_ID")) Then Continue While

                            ' if we get to here then somewhere in the results table they've timed out and we should run the report regardless...
                            Dim atAlarmTransTimeZone As Boolean = False

                            Dim timeOut As Integer = 0

                            Dim timeSinceTrans As Integer = 0

                            ' Offsets count from the transaction, not from the previous report.
                            ' With Delay 5, reports fall due 7, 10, 15 and 25 minutes after
                            ' TransDateTime. A TimesRun above 3 leaves timeSinceTrans at 0, and
                            ' the row is skipped.
                            Select Case getAWResults("TimesRun")
                                Case 0 '' add 2 minutes
                                    timeSinceTrans = 2
                                Case 1 '' add 3 minutes
                                    timeSinceTrans = 5
                                Case 2 '' add 5 minutes
                                    timeSinceTrans = 10
                                Case 3 '' add 10 minutes
                                    timeSinceTrans = 20
                            End Select

                            If timeSinceTrans > 0 Then
                                ' Both sides are cut to whole seconds before comparing, and
                                ' TransDateTime goes through ConvertDateFromUTCDate to be compared
                                ' with local Now. Example: TransDateTime converts to 10:00:00,
                                ' Delay is 5 and TimesRun is 1. The report is due once Now passes
                                ' 10:10:00, and timeOut becomes 10, shown in the subject as 10
                                ' minutes.
                                If CDate(Format(Now, "yyyy-MM-dd HH:mm:ss")) > CDate(Format(ConvertDateFromUTCDate(getAWResults("TransDateTime")).AddMinutes(getAWResults("Delay") + timeSinceTrans), "yyyy-MM-dd HH:mm:ss")) Then
                                    atAlarmTransTimeZone = True
                                    timeOut = getAWResults("Delay") + timeSinceTrans
                                End If
                            End If

                            If atAlarmTransTimeZone Then
                                '' if we got one time out then run the report...
                                If MakeAlarmWatchReport(getAWResults("Site_ID"),
                                                     getAWResults("Panel_ID"),
                                                     getAWResults("Input_ID"),
                                                     getAWResults("NotUsedReader"),
                                                     getAWResults("Direction"),
                                                     getAWResults("ActiveOnly"),
                                                     getAWResults("IncludeReportSettings"),
                                                     getAWResults("Email"),
                                                     timeOut) Then

                                    ' The new count is taken from the reader row, so a row at
                                    ' TimesRun 3 becomes 4 here and is removed by the cleanup
                                    ' after the loop.
                                    Using updateCommand As DbCommand = GetNewCommand("UPDATE AlarmWatchRun SET TimesRun = @TimesRun WHERE Site_ID = @Site_ID", connection, 90)
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@TimesRun", DbDataType.Int, 4, getAWResults("TimesRun") + 1))
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, getAWResults("Site_ID")))
                                        updateCommand.ExecuteNonQuery()
                                    End Using

                                End If
                            End If

                        End While
                    End If

                End Using

            End Using

            ' Runs after the reader is closed. Rows with TimesRun above 3 have had their last
            ' follow-up and are deleted; the next trigger in CheckAlarmWatch creates a fresh row.
            Using cleanCommand As DbCommand = GetNewCommand("DELETE FROM AlarmWatchRun WHERE TimesRun > 3 ", connection, 90)
                cleanCommand.ExecuteNonQuery()
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Builds the people in/out alarm-watch report for one site and input, renders it to PDF and
    ''' mails it to email. Returns True after the e-mail and system transaction are written, and
    ''' False after logging any exception. A timeSinceTrans above 0 is appended to the subject as a
    ''' minute count, so the -1 passed by CheckAlarmWatch gives the bare subject.
    ''' </summary>
    Public Shared Function MakeAlarmWatchReport(ByVal siteID As Guid,
                                         ByVal panelID As Guid,
                                         ByVal inputID As Guid,
                                         ByVal notUsedReader As Boolean,
                                         ByVal direction As Integer,
                                         ByVal activePeopleOnly As Boolean,
                                         ByVal includeReportSettings As Boolean,
                                         ByVal email As String,
                                         ByVal timeSinceTrans As Integer) As Boolean

        Try
            Dim instanceReportSource As New Telerik.Reporting.InstanceReportSource()
            Dim rep As New Global.Valvivio.AlarmWatchReportGenerator

            Dim ds As New DataSet
            Dim reportSettingsString As String = String.Empty

            '-----been added to run headless report in agent-------------

            Dim test As New List(Of Guid)
            Dim eventDate As DateTime

            ' An empty Guid list and an unassigned eventDate, which holds DateTime's default, are
            ' passed in; the middle-name setting comes from AppSettings.
            rep.DataSource = CreateReport.AlarmWatch(siteID, panelID, inputID, test, notUsedReader, eventDate,
                                                     Nothing,
                                                     direction,
                                                     activePeopleOnly,
                                                     AppSettings.MiddleNameEnabled, includeReportSettings, reportSettingsString)

            If includeReportSettings Then
                rep.ReportSettingsHeader.Visible = True
                rep.ReportSettings.Visible = True
                rep.ReportSettings.Value = reportSettingsString.ToString()
            Else
                rep.ReportSettingsHeader.Visible = False
                rep.ReportSettings.Visible = False
            End If

            instanceReportSource.ReportDocument = rep

            Dim reportProcessor As New Telerik.Reporting.Processing.ReportProcessor()
            ' Renders in memory as PDF. The stream is rewound to 0 so the attachment is read from
            ' its start.
            Dim renderingResult As Telerik.Reporting.Processing.RenderingResult = reportProcessor.RenderReport("PDF", instanceReportSource, Nothing)

            Dim ms As New System.IO.MemoryStream(renderingResult.DocumentBytes)
            ms.Position = 0

            Dim msg As String = GetResource("AlarmWatchInOutReportAgent")

            If timeSinceTrans > 0 Then
                msg = String.Format("{0} {1} {2}", msg, timeSinceTrans, GetResource("minutes"))
            End If

            SendReport(ms, email, Site.GetSiteName(siteID) & " - " & GetResource("AlarmWatch"), GetResource("PeopleInOutReport"), msg, Enums.ReportFormat.pdf)
            SystemTransaction.InsertNew(SystemTransactionType.AddReportTask, ObjectType.ReportTask, Guid.Empty, siteID, Nothing, Guid.Empty, Nothing, "Alarm Watch Report", Nothing)
            Return True
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ReportTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Alarm Watch Report: " & ex.Message, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every AlarmWatchRun row for all sites. That cancels every pending follow-up report
    ''' and lets the next trigger in CheckAlarmWatch send an immediate report again for zero-delay
    ''' watches.
    ''' </summary>
    Public Shared Sub RemoveAllAlarmWatchRun()

        If Not DatabaseState.CanConnect Then Exit Sub

        Using connection As DbConnection = GetNewConnection
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Using command As DbCommand = GetNewCommand("DELETE FROM AlarmWatchRun", connection, 90)
                command.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Executes sp_WatchDog with no parameters. Nothing is read back, and an exception from the
    ''' procedure itself is not caught here.
    ''' </summary>
    Public Shared Sub WatchDog() ''does a WatchDog pulse to ScheduledTaskRunning table
        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        Using connection As DbConnection = GetNewConnection
            Using command As DbCommand = GetNewCommand("sp_WatchDog", connection, 90)
                command.CommandType = CommandType.StoredProcedure
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                command.ExecuteNonQuery()
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Refreshes LastSeen on this machine's SoftwareConnections row for the default principal and
    ''' the application title. If the row is missing, it is inserted with login time and version. It
    ''' must run more often than every 20 minutes; otherwise a login-path UpdateConnectionStatus
    ''' call elsewhere deletes the row as stale.
    ''' </summary>
    Public Shared Sub Heartbeat()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        Dim lastSeen As DateTime

        Dim clientPrincipalID As Guid
        clientPrincipalID = ValvivioPrincipal.DefaultPrincipalID

        Dim machineName As String
        Dim softwareName As String

        machineName = Environment.MachineName
        softwareName = My.Application.Info.Title.ToString

        Dim madeRecord As Boolean = False

        Dim query As String = "SELECT * FROM SoftwareConnections WHERE PrincipalID = @DefaultPrincipal AND MachineName = @MachineName AND SoftwareName = @SoftwareName"

        Using connection As DbConnection = GetNewConnection(True)
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using command As DbCommand = GetNewCommand(query, connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@DefaultPrincipal", DbDataType.UniqueIdentifier, 16, clientPrincipalID))
                command.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, 50, machineName))
                command.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, softwareName))

                Using rdr As DbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        madeRecord = True
                    End If
                End Using
            End Using

            ' Only the INSERT needs PrincipalName, LastLogIn and SoftwareVersion; LastSeen and the
            ' three key parameters are shared by both statements. On insert, LastLogIn and
            ' LastSeen come from two separate UtcNow reads.
            Using addUpdateCommand As DbCommand = GetNewCommand(90)
                If madeRecord Then
                    addUpdateCommand.CommandText = "UPDATE SoftwareConnections SET LastSeen = @LastSeen WHERE PrincipalID = @DefaultPrincipal AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
                Else
                    addUpdateCommand.CommandText = "INSERT INTO SoftwareConnections (PrincipalID, MachineName, SoftwareName, PrincipalName, LastSeen, LastLogIn, SoftwareVersion) VALUES (@DefaultPrincipal, @MachineName, @SoftwareName, @PrincipalName, @LastSeen, @LastLogIn, @SoftwareVersion)"
                    addUpdateCommand.Parameters.Add(CreateParameterWithValue("@PrincipalName", DbDataType.NVarChar, 255, "Valvivio System"))
                    addUpdateCommand.Parameters.Add(CreateParameterWithValue("@SoftwareVersion", DbDataType.NVarChar, 50, My.Application.Info.Version.ToString))
                    addUpdateCommand.Parameters.Add(CreateParameterWithValue("@LastLogIn", DbDataType.DateTime, DateTime.UtcNow))
                End If
                addUpdateCommand.Connection = connection

                lastSeen = DateTime.UtcNow

                addUpdateCommand.Parameters.Add(CreateParameterWithValue("@LastSeen", DbDataType.DateTime, lastSeen))

                addUpdateCommand.Parameters.Add(CreateParameterWithValue("@DefaultPrincipal", DbDataType.UniqueIdentifier, clientPrincipalID))
                addUpdateCommand.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, 50, machineName))
                addUpdateCommand.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, softwareName))

                addUpdateCommand.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

#Region "Auto Import"

#Region "Alarm Viewer"

    ''' <summary>
    ''' Marks old alarms as Status C using AutoClearDays and AutoClearAll from ApplicationSettings;
    ''' a value below 2 days turns this off. With AutoClearAll, every non-C alarm at least
    ''' AutoClearDays old is cleared. Otherwise only alarms with no DeviceTransaction for their
    ''' device, door or, for DeviceType 6, panel and transaction type are cleared. When any rows
    ''' change, a system transaction records the count.
    ''' </summary>
    Public Shared Sub ClearAlarms()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        Dim autoClearDays As Integer
        Dim autoClearAll As Boolean

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            '' this comes first so we've got up to date details from the server...
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Dim Query As String = "SELECT AutoClearDays, AutoClearAll FROM ApplicationSettings"

            autoClearDays = 0
            autoClearAll = False

            Using command As DbCommand = GetNewCommand(Query, connection, 90)
                Using rdr As DbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        ' If ApplicationSettings has several rows, the last one read wins. With no
                        ' row, the 0 and False defaults stay and nothing is cleared.
                        While rdr.Read()
                            autoClearDays = rdr("AutoClearDays")
                            autoClearAll = rdr("AutoClearAll")
                        End While
                    End If
                End Using
            End Using

            If autoClearDays >= 2 Then
                Dim updateQuery As String = String.Empty
                If autoClearAll Then
                    ' The age test adds AutoClearDays to the alarm time. With 7, an alarm at 09:00
                    ' UTC is cleared by any call from 09:00 UTC seven days later.
                    updateQuery = "UPDATE Alarm SET [Status] = 'C' " & _
                                  "WHERE [Status] <> 'C' " & _
                                  "AND GETUTCDATE() >= DATEADD(DAY, @ClearDays, [DateTime]) "
                Else
                    ' Configured alarms are kept. The NOT EXISTS mirrors the device matching in
                    ' HasNewEscalations and ProcessNewTransactions and adds a panel match for
                    ' DeviceType 6, but it does not check TransactionSettings.Active.
                    updateQuery += "UPDATE Alarm SET [Status] = 'C' " & _
                                   "WHERE [Status] <> 'C' " & _
                                   "AND GETUTCDATE() >= DATEADD(DAY, @ClearDays, [DateTime]) " & _
                                   "AND NOT EXISTS (SELECT * " & _
                                   "FROM DeviceTransaction " & _
                                   "  WHERE (DeviceTransaction.Device_ID = (SELECT Door.ID " & _
                                   "FROM Door " & _
                                   "    INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " & _
                                   "    INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " & _
                                   "WHERE Reader.ID = Alarm.AccessType_ID " & _
                                   ") " & _
                                   "  OR DeviceTransaction.Device_ID = Alarm.AccessType_ID " & _
                                   "  OR (Alarm.DeviceType = 6 AND DeviceTransaction.Device_ID = Alarm.Panel_ID)) " & _
                                   "  AND DeviceTransaction.TransactionType = Alarm.TransType)"
                End If

                Dim recordsAffected As Integer

                Using clearCommand As DbCommand = GetNewCommand(updateQuery, connection, 300)
                    clearCommand.Parameters.Add(CreateParameterWithValue("@ClearDays", DbDataType.Int, 4, autoClearDays))

                    recordsAffected = clearCommand.ExecuteNonQuery()
                End Using

                If recordsAffected > 0 Then
                    SystemTransaction.InsertNew(SystemTransactionType.UserDefinedCategory1, ObjectType.Reader, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Format("Auto cleared {0} alarms older than {1} days", recordsAffected, autoClearDays), Nothing)
                End If

            End If

        End Using

    End Sub

#End Region

#Region "Update Holidays for Past Year"

    ''' <summary>
    ''' Finds every site with at least one non-deleted holiday of RecurrenceMode 2 and rebuilds that
    ''' site's holiday table. The table is queued to each of the site's non-deleted panels of the
    ''' listed types, and the device statuses of the site's EPlexDoor doors are then marked dirty.
    ''' Each table holds all of the site's non-deleted holidays, not only the mode-2 ones, at four
    ''' characters per holiday, padded with NULs to 64 entries. Sites without a qualifying holiday
    ''' receive nothing.
    ''' </summary>
    Public Shared Sub UpdateHolidays()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()

            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Dim holidaySQL As String

            holidaySQL = "SELECT DISTINCT SiteHolidays.Site_ID " & _
                         "FROM SiteHolidays WITH (NOLOCK) " & _
                         "INNER JOIN Holiday WITH (NOLOCK) " & _
                         "ON Holiday.ID = SiteHolidays.Holiday_ID " & _
                         "WHERE Holiday.RecurrenceMode = 2 And Holiday.Deleted = 0 "

            Dim holidayList As New Dictionary(Of Guid, String) 'holds the holiday entries while we loop through holidays
            Dim siteList As New List(Of Guid)  'holds all the siteIDs of the Panels we need to send the Data to

            Using command As DbCommand = GetNewCommand(holidaySQL, connection, 90)
                Using rdr As DbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        While rdr.Read
                            If Not siteList.Contains(rdr("Site_ID")) Then siteList.Add(rdr("Site_ID"))
                        End While
                    End If
                End Using
            End Using

            '-------------------------------------------------------------------------
            'get the setup of the site holidays
            Dim holidaysQuery As String

            holidaysQuery = "SELECT Holiday.*, SiteHolidays.* " &
                             "FROM SiteHolidays WITH (NOLOCK) " &
                             "INNER JOIN Holiday WITH (NOLOCK) " &
                             "ON Holiday.ID = SiteHolidays.Holiday_ID " &
                             "WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 "

            Dim holidayYears As String
            Dim holidayMonth As Integer
            Dim holidayDay As Integer
            Dim holidayMonthHex As String
            Dim holidayDayHex As String
            Dim holidayType As String
            Dim hq As String

            Dim week As Integer

            Dim dateAnnualField As DateTime

            Dim yourDate As DateTime

            Dim startDate As DateTime = Now.Date.AddDays(-1) 'need to start one day earlier than today to get the dates shifted back one day when passed to the panels
            Dim holidayCount As Integer

            Using command As DbCommand = GetNewCommand(holidaysQuery, connection, 90)
                ' One command serves every site; only the @Site_ID value changes between
                ' executions.
                command.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

                For Each s As Guid In siteList

                    command.Parameters("@Site_ID").Value = s
                    hq = Nothing
                    ' hq starts as Nothing. VB string concatenation treats Nothing as empty, so
                    ' the first &= simply sets it.
                    holidayCount = 0
                    Using rdrAnnualHols As DbDataReader = command.ExecuteReader

                        If rdrAnnualHols.HasRows Then
                            While rdrAnnualHols.Read
                                dateAnnualField = If(IsDBNull(rdrAnnualHols("HolidayDate")), Nothing, rdrAnnualHols("HolidayDate"))
                                holidayCount += 1

                                ' A holiday without a fixed HolidayDate is computed for the
                                ' current year as the nth RecurrenceDay weekday of
                                ' RecurrenceMonth, using DayOfWeek numbering, where 0 is Sunday.
                                If IsDBNull(rdrAnnualHols("HolidayDate")) Then
                                    holidayMonth = rdrAnnualHols("RecurrenceMonth")
                                    week = rdrAnnualHols("RecurrenceWeek")
                                    holidayDay = rdrAnnualHols("RecurrenceDay") ' first need to calculate what the day'd be then

                                    yourDate = Now()
                                    dateAnnualField = New Date(yourDate.Year, holidayMonth, 1)

                                    ' Example: if the 1st is a Tuesday and RecurrenceDay is 4
                                    ' (Thursday), the loop stops on the 3rd, and week 2 adds 7 to
                                    ' give the 10th. Week 5 means the last such weekday: the 3rd
                                    ' plus 28 is the 31st. In a 30-day month that rolls into the
                                    ' next month, so 7 days are taken back to give the 24th.
                                    If CInt(dateAnnualField.DayOfWeek) <> holidayDay Then
                                        While CInt(dateAnnualField.DayOfWeek) <> holidayDay
                                            dateAnnualField = dateAnnualField.AddDays(1)
                                        End While
                                    End If

                                    Dim increment As Integer = 7 * (week - 1)
                                    dateAnnualField = dateAnnualField.AddDays(increment)

                                    If week = 5 Then
                                        If dateAnnualField.Month <> holidayMonth Then dateAnnualField = dateAnnualField.AddDays(-7)
                                    End If

                                End If

                                Dim hexValue As String

                                ' RecurrenceMode 0 puts the year's last two digits in the year
                                ' slot, and any other mode puts character 0 there.
                                If rdrAnnualHols("RecurrenceMode") = 0 Then 'repeat every year

                                    ' Mid on the year gives its third and fourth digits as text.
                                    ' Those digits, the month and the day are each passed through
                                    ' Comms.HexToDecimal, and each result becomes a single
                                    ' character.
                                    hexValue = Mid(dateAnnualField.Year, 3, 2)
                                    holidayYears = ChrW(Convert.ToInt32(Comms.HexToDecimal(hexValue)))
                                Else
                                    holidayYears = ChrW("00")
                                End If

                                hexValue = dateAnnualField.Month
                                holidayMonthHex = ChrW(Convert.ToInt32(Comms.HexToDecimal(hexValue)))

                                hexValue = dateAnnualField.Day
                                holidayDayHex = ChrW(Convert.ToInt32(Comms.HexToDecimal(hexValue)))

                                ' HolidayType is stored as its value plus 1, so type 0 becomes
                                ' character 1. The four characters are appended in the order day,
                                ' month, year, type.
                                holidayType = ChrW(rdrAnnualHols("HolidayType") + 1)

                                hq &= holidayDayHex & holidayMonthHex & holidayYears & holidayType
                            End While

                            ' Pads the table to 64 entries. The loop runs 64 minus holidayCount
                            ' times, so 10 holidays get 54 blank entries and a 256-character
                            ' string. With 64 or more holidays nothing is added.
                            For i As Integer = holidayCount To 63
                                hq &= vbNullChar & vbNullChar & vbNullChar & vbNullChar
                            Next

                            ' Only sites whose query returned rows get an entry, and only those
                            ' sites are sent packages below.
                            holidayList.Add(s, hq)

                        End If

                    End Using

                Next

            End Using
            'holiday stuff for the dictionary

            '-------------------------------------------------------------------------------------------

            Dim panelSql As String

            ' Only non-deleted panels whose Type falls in the ranges listed in the query receive
            ' the table.
            panelSql = "SELECT ID FROM Panel WITH (NOLOCK) " & _
                       "WHERE Site_ID = @Site_ID AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type BETWEEN 12 AND 13) AND Deleted = 0 "

            Using command As DbCommand = GetNewCommand(panelSql, connection, 90)
                command.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

                '-------------------------------------------------------------------------------------------------------------

                Dim site_ID As Guid
                For Each site_ID In holidayList.Keys

                    command.Parameters("@Site_ID").Value = site_ID

                    Using rdrPanels As DbDataReader = command.ExecuteReader
                        If rdrPanels.HasRows Then
                            While rdrPanels.Read
                                ' One package per panel carries the whole site string, with Len of
                                ' that string as its length, which is 256 for a padded table.
                                ServerPackage.NewPackage(site_ID, rdrPanels("ID"), 1, Nothing, holidayList(site_ID), CommandCode.HolidayData, CStr(CommandSuffix.Holidays), 2, Len(holidayList(site_ID)), Nothing, PackagePriority.Normal)
                            End While
                        End If
                    End Using


                Next

            End Using

            ' Marks the device statuses of the site's non-deleted EPlexDoor doors as dirty, for
            ' every site that received a holiday table. No package is built for these doors here.
            Using dsQuery As DbCommand = GetNewCommand("UPDATE DeviceStatus SET Dirty = 1 FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID WHERE DoorGroup.Site_ID = @Site_ID AND EPlexDoor.Deleted = 0 ", connection, 90)
                dsQuery.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                Dim site_ID As Guid
                For Each site_ID In holidayList.Keys
                    dsQuery.Parameters("@Site_ID").Value = site_ID
                    dsQuery.ExecuteNonQuery()
                Next
            End Using
        End Using
    End Sub

#End Region

#Region "Delete Credentials on Expiry Date"

    Public Shared Sub DeleteExpiredCredentials()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        Using connection As DbConnection = GetNewConnection()

            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using deleteCredentialsCommand As DbCommand = GetNewCommand("sp_dailyDeleteOnExpiry", connection, 0)
                deleteCredentialsCommand.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, ValvivioPrincipal.DefaultPrincipalID))
                deleteCredentialsCommand.Parameters.Add(CreateParameterWithValue("@AutoDeleteType", DbDataType.Int, 4, AppSettings.AutoDeleteOnExpiry))
                deleteCredentialsCommand.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 50, Environment.MachineName))
                deleteCredentialsCommand.CommandType = CommandType.StoredProcedure
                deleteCredentialsCommand.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

#Region "Total People by Hour Report"

    ''' <summary>
    ''' Sends the total-people-by-hour report for every active TotalPeopleByHourReport row that has
    ''' an e-mail address, one report per row. It does nothing without CanConnect or an SMTP host. A
    ''' failure for one site is caught inside MakeTotalPeopleByHourReport, so the remaining rows are
    ''' still processed.
    ''' </summary>
    Public Shared Sub CheckTotalPeopleByHourReport()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub
        ''has the thing got an email address?
        If Not SMTP.HostExists() Then Exit Sub

        Dim getTPBQuery As String = "SELECT Site_ID, Email FROM TotalPeopleByHourReport WHERE Active = 1 AND Email IS NOT NULL"

        Using connection As DbConnection = GetNewConnection(True)
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using getTPBCommand As DbCommand = GetNewCommand(getTPBQuery, connection, 90)

                Using getTPBResults As DbDataReader = getTPBCommand.ExecuteReader
                    If getTPBResults.HasRows Then
                        While getTPBResults.Read
                            MakeTotalPeopleByHourReport(getTPBResults("Site_ID"), getTPBResults("Email"))
                        End While
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Renders the report for one site to PDF and mails it. The same resource text serves as the
    ''' report name, the subject and the second half of the task name. Any exception is logged and
    ''' recorded as a system transaction; nothing is returned to the caller.
    ''' </summary>
    Public Shared Sub MakeTotalPeopleByHourReport(ByVal siteID As Guid, ByVal email As String)
        Try
            Dim instanceReportSource As New Telerik.Reporting.InstanceReportSource()
            Dim rep As New Global.Valvivio.TotalPeopleByHourReportGenerator

            Dim endDate As DateTime
            Dim ds As New DataSet

            Dim readerIDs As New List(Of Guid)

            Dim reportSettingsString As String = String.Empty

            ' The report gets an empty reader list and a default endDate. The period shown is the
            ' local time now.
            rep.DataSource = CreateReport.TotalPeopleByHour(siteID, String.Empty, readerIDs, Nothing, endDate, True, reportSettingsString)
            rep.ReportPeriod.Value = Now
            rep.ReportSettings.Value = reportSettingsString
            instanceReportSource.ReportDocument = rep

            Dim reportProcessor As New Telerik.Reporting.Processing.ReportProcessor()
            Dim renderingResult As Telerik.Reporting.Processing.RenderingResult = reportProcessor.RenderReport("PDF", instanceReportSource, Nothing)

            Dim ms As New System.IO.MemoryStream(renderingResult.DocumentBytes)
            ms.Position = 0

            SendReport(ms, email, Site.GetSiteName(siteID) & " - " & GetResource("TotalPeopleByHourReport"), GetResource("TotalPeopleByHourReport"), GetResource("TotalPeopleByHourReport"), Enums.ReportFormat.pdf)
            SystemTransaction.InsertNew(SystemTransactionType.AddReportTask, ObjectType.ReportTask, Guid.Empty, siteID, Nothing, Guid.Empty, Nothing, "Total People by Hour Report", Nothing)

        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            SystemTransaction.InsertNew(SystemTransactionType.UnknownError, ObjectType.ReportTask, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Total People by Hour Report: " & ex.Message, Nothing)
        End Try

    End Sub

#End Region

#Region "Update Past Annual Holidays"

    ''' <summary>
    ''' Runs sp_UpdatePastAnnualHolidays with no parameters; the procedure decides what it changes.
    ''' </summary>
    Public Shared Sub UpdatePastAnnualHolidays()

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Exit Sub

        Using connection As DbConnection = GetNewConnection
            Using command As DbCommand = GetNewCommand("sp_UpdatePastAnnualHolidays", connection, 90)
                command.CommandType = CommandType.StoredProcedure

                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                command.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

#End Region

End Class

End Namespace
