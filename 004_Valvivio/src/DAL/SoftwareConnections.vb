' Keeps a shared in-memory table of software connection records (which principal runs which
' software on which machine, with last-seen and last-login times) in step with the
' SoftwareConnections database table. Rows are identified everywhere by the triple PrincipalID,
' MachineName and SoftwareName. Populate refreshes the whole cache and
' GetExistingSoftwareConnection refreshes one row. The create, update and remove methods write
' single rows back, then accept or reject the local change by the save count. Database paths check
' DatabaseState.CanConnect and clear it when a connection fails to open, and cached row changes
' are filtered and re-raised through SoftwareConnectionChanged.
Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports Valvivio.ApplicationSettings
Imports System.Data.Common

Namespace DAL
    Friend Class SoftwareConnections
        ''' <summary>
        ''' Name of both the database table and the cached DataTable, so Populate and the shared
        ''' table initializer look up the same table.
        ''' </summary>
        Private Shared tableName As String = "SoftwareConnections"

        ''' <summary>
        ''' Raised by OnRowChanged for the subset of row events on the cached table that listeners
        ''' should see.
        ''' </summary>
        Friend Shared Event SoftwareConnectionChanged As DataRowChangeEventHandler

        ''' <summary>
        ''' Shared adapter whose SelectCommand only Populate uses; Populate locks that command
        ''' because this one instance serves every thread.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreatePrincipalDataAdapter()

        ''' <summary>
        ''' The shared cache every method reads and merges into; it is guarded by SyncLock on the
        ''' table itself in Populate, GetAllLogIns and GetExistingSoftwareConnection.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Shared field initializers run before this body, so table already exists when its events
        ''' are hooked here.
        ''' </summary>
        Shared Sub New()
            AddHandler table.RowChanged, AddressOf OnRowChanged
            ' RowDeleted is routed to the same filter so deletions reach listeners as well as
            ' adds, commits and rollbacks.
            AddHandler table.RowDeleted, AddressOf OnRowChanged
        End Sub

        ''' <summary>
        ''' Builds a full adapter whose four commands all identify a row by PrincipalID, MachineName
        ''' and SoftwareName, matching the key the cache uses for Rows.Find.
        ''' </summary>
        Private Shared Function CreatePrincipalDataAdapter() As DbDataAdapter
            Dim result As DbDataAdapter = GetNewDataAdapter

            '
            ' SelectCommand
            '
            Dim selectCommand As DbCommand = GetNewCommand(90)

            With selectCommand
                ' Joins the principal table so each row also carries GivenName and Surname;
                ' DISTINCT keeps duplicate join results from producing repeated keys.
                .CommandText = "SELECT DISTINCT sc.PrincipalID, sc.MachineName, sc.PrincipalName, sc.LastSeen, " +
                    "sc.LastLogIn, sc.SoftwareVersion, sc.SoftwareName, kp.GivenName as GivenName, " +
                    "kp.Surname as Surname " +
                    "FROM SoftwareConnections sc Join ValvivioPrincipal kp on sc.PrincipalID=kp.ID "
                .Connection = Common.GetNewConnectionNoSQLServerCheck
            End With

            result.SelectCommand = selectCommand

            '
            ' InsertCommand
            '
            Dim insertCommand As DbCommand = GetNewCommand(90)

            ' Insert takes every column from the row's Current values, so a new row is stored
            ' exactly as it was filled in locally.
            With insertCommand
                .CommandText = "InsertSoftwareConnections"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@PrincipalName", DbDataType.NVarChar, 255, "PrincipalName", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastSeen", DbDataType.DateTime, 8, "LastSeen", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastLogIn", DbDataType.DateTime, 8, "LastLogIn", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SoftwareVersion", DbDataType.NVarChar, 50, "SoftwareVersion", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
            End With

            result.InsertCommand = insertCommand

            '
            ' UpdateCommand
            '
            Dim updateCommand As DbCommand = GetNewCommand(90)

            ' Key columns are bound to their Original values so the procedure finds the stored
            ' record even if a key column was edited locally; only the descriptive columns use
            ' Current values.
            With updateCommand
                .CommandText = "UpdateSoftwareConnections"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@PrincipalName", DbDataType.NVarChar, 255, "PrincipalName", DataRowVersion.Current, True, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastSeen", DbDataType.DateTime, 8, "LastSeen", DataRowVersion.Current, True, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@LastLogIn", DbDataType.DateTime, 8, "LastLogIn", DataRowVersion.Current, True, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SoftwareVersion", DbDataType.NVarChar, 50, "SoftwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Original, False, ParameterDirection.Input))
            End With

            result.UpdateCommand = updateCommand

            '
            ' DeleteCommand
            '
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            ' Delete binds all three key columns to Original values, because once a row is deleted
            ' only its original version can still be read.
            With deleteCommand
                .CommandText = "DELETE FROM SoftwareConnections WHERE PrincipalID = @PrincipalID AND MachineName = @MachineName AND SoftwareName = @SoftwareName"
                .Parameters.Add(CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@MachineName", DbDataType.NVarChar, 50, "MachineName", DataRowVersion.Original, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Original, False, ParameterDirection.Input))
            End With

            result.DeleteCommand = deleteCommand

            Return result
        End Function

        ''' <summary>
        ''' Reloads the whole table from the database and reconciles the cache. Example: cache holds
        ''' A and B, the database returns B and C; A is removed, B takes the fresh values and C is
        ''' added.
        ''' </summary>
        Public Shared Sub Populate()
            If DatabaseState.CanConnect Then
                If table.Columns.Count = 0 Then
                    If Not FillSchema(table) Then
                        Exit Sub
                    End If
                End If

                'do not change main table
                Dim toRemove As DataTable = ds.Tables(tableName).Clone

                ' Opening, filling and closing happen under one lock on the shared SelectCommand,
                ' so two threads never use its connection at the same time.
                SyncLock theAdapter.SelectCommand
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        ' A failed open marks the database unreachable and leaves the cache
                        ' untouched, so callers still read the old rows.
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(toRemove)
                    Finally
                        ' Closing in Finally frees the connection even if Fill throws, but the
                        ' exception still leaves Populate before the cache is touched.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                Dim row As DataRow
                SyncLock table
                    ' ToArray takes a snapshot first, because removing rows while enumerating the
                    ' live collection would break the loop.
                    For Each row In table.AsEnumerable.ToArray
                        ' Find with three values searches the clone's primary key, so the key must
                        ' be these three columns in this order; rows missing from the fresh result
                        ' were removed on the server.
                        If toRemove.Rows.Find(New Object() {row("PrincipalID"), row("MachineName"), row("SoftwareName")}) Is Nothing Then
                            table.Rows.Remove(row)
                        End If
                    Next

                    ' With preserveChanges False, the freshly loaded values overwrite matching
                    ' cached rows and new keys are added.
                    table.Merge(toRemove, False)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Returns a snapshot list of SoftwareConnection objects rather than live rows, after
        ''' trying a refresh first.
        ''' </summary>
        Public Shared Function GetAllLogIns() As IEnumerable(Of SoftwareConnection)
            Populate()
            ' No columns means the schema was never loaded, so there is nothing to wrap; if only
            ' the refresh failed, the previously cached rows are still returned.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of SoftwareConnection)()
            End If
            ' The table is read into a list under its lock before this returns.
            SyncLock table
                Return table.Rows.Cast(Of DataRow)().Select(Function(row) New SoftwareConnection(row)).ToList
            End SyncLock
        End Function

        ''' <summary>
        ''' Stamps the row's LastSeen with the current UTC time and writes just that column back;
        ''' returns True only when the save reports at least one affected row.
        ''' </summary>
        Friend Shared Function UpdateConnection(row As DataRow) As Boolean
            If DatabaseState.CanConnect Then
                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    Using command As DbCommand = connection.CreateCommand
                        command.CommandText = "UPDATE SoftwareConnections " +
                                              "SET    LastSeen = @LastSeen " +
                                              "WHERE  PrincipalID = @PrincipalID AND " +
                                              "       MachineName = @MachineName AND " +
                                              "       SoftwareName = @SoftwareName"
                        ' Key parameters read the row's Original version, so the WHERE clause
                        ' matches the record as it was loaded.
                        command.Parameters.Add(CreateParameter("@PrincipalID",
                                                               DbDataType.UniqueIdentifier,
                                                               16,
                                                               "PrincipalID",
                                                               DataRowVersion.Original,
                                                               False,
                                                               ParameterDirection.Input))
                        command.Parameters.Add(CreateParameter("@MachineName",
                                                               DbDataType.NVarChar,
                                                               50,
                                                               "MachineName",
                                                               DataRowVersion.Original,
                                                               False,
                                                               ParameterDirection.Input))
                        command.Parameters.Add(CreateParameter("@SoftwareName",
                                                               DbDataType.NVarChar,
                                                               50,
                                                               "SoftwareName",
                                                               DataRowVersion.Original,
                                                               False,
                                                               ParameterDirection.Input))
                        command.Parameters.Add(CreateParameter("@LastSeen",
                                                               DbDataType.DateTime,
                                                               8,
                                                               "LastSeen",
                                                               DataRowVersion.Current,
                                                               True,
                                                               ParameterDirection.Input))
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.UpdateCommand = command
                            Try
                                ' An open failure is only logged here; the State check below then
                                ' skips the save and the method falls through to False.
                                connection.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString())
                                DatabaseState.CanConnect = False
                            End Try
                            If connection.State = ConnectionState.Open Then
                                ' Locking the row keeps the LastSeen edit, the save and the accept
                                ' or reject step together, so no other thread sees a half-finished
                                ' change.
                                SyncLock row
                                    row("LastSeen") = ConvertDateToUTCDate(Now)
                                    If Common.Save(row, adapter, connection) = 0 Then
                                        ' A zero count means no record was updated, so the edited
                                        ' LastSeen is rolled back to the loaded value.
                                        row.RejectChanges()
                                    Else
                                        row.AcceptChanges()
                                        Return True
                                    End If
                                End SyncLock
                            End If
                        End Using
                    End Using
                End Using
            End If
            Return False
        End Function

        ''' <summary>
        ''' Registers a login of this principal on this machine for the current application: reuses
        ''' the existing row if the database or cache has one, otherwise adds a new row, then sets
        ''' LastSeen and LastLogIn to the same UTC instant.
        ''' </summary>
        Public Shared Function CreateSoftwareConnection(pid As Guid, principalName As String, machineName As String) As SoftwareConnection
            Dim rightNow As Date = ConvertDateToUTCDate(Now)
            ' The lookup runs before the CanConnect check, and it can itself clear CanConnect, in
            ' which case this returns Nothing without saving.
            Dim row As DataRow = GetExistingSoftwareConnection(pid, machineName)
            If DatabaseState.CanConnect Then
                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    ' A fresh adapter is built here instead of the shared one, so this save never
                    ' contends with Populate's lock on the shared SelectCommand.
                    Using adapter As DbDataAdapter = CreatePrincipalDataAdapter()
                        If row Is Nothing Then
                            row = table.NewRow
                            row("PrincipalID") = pid
                            row("PrincipalName") = principalName
                            row("MachineName") = machineName
                            row("SoftwareName") = ApplicationSettings.ApplicationName
                            ' The row joins the cache before the save; if the save fails,
                            ' RejectChanges on an Added row removes it from the table again.
                            table.Rows.Add(row)
                        End If
                        row("LastSeen") = rightNow
                        row("LastLogIn") = rightNow
                        row("SoftwareVersion") = ApplicationSettings.ApplicationVersion
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return Nothing
                        End Try
                        ' A save count of zero rolls back every local edit, so a reused row keeps
                        ' its loaded LastSeen and version and the caller gets Nothing.
                        If Common.Save(row, adapter, connection) = 0 Then
                            row.RejectChanges()
                            Return Nothing
                        Else
                            row.AcceptChanges()
                        End If
                        Return New SoftwareConnection(row)
                    End Using
                End Using
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Deletes one connection record from the database and, on success, from the cache.
        ''' </summary>
        Public Shared Sub RemoveSoftwareConnection(row As DataRow)

            If DatabaseState.CanConnect Then
                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    Using adapter As DbDataAdapter = CreatePrincipalDataAdapter()
                        ' Turning off automatic accept leaves the row in Deleted state after the
                        ' save, so the code below decides whether to finalize or undo the delete.
                        adapter.AcceptChangesDuringUpdate = False
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        ' The row is marked deleted only after the connection opened, so a failed
                        ' open leaves it untouched.
                        row.Delete()
                        If Common.Save(row, adapter, connection) = 0 Then
                            row.RejectChanges()
                        Else
                            ' Accepting a Deleted row removes it from the table; the RejectChanges
                            ' branch above restores it instead when nothing was deleted.
                            row.AcceptChanges()
                        End If
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Fetches the one row for this principal, machine and current ApplicationName from the
        ''' database, merges it into the cache, then looks it up there.
        ''' </summary>
        Private Shared Function GetExistingSoftwareConnection(pid As Guid, machineName As String) As DataRow
            If DatabaseState.CanConnect Then
                If table.Columns.Count = 0 Then
                    If Not FillSchema(table) Then
                        Return Nothing
                    End If
                End If

                ' The clone has the cache's columns and key but no rows, so Fill loads only the
                ' queried record and the merge can match it by key.
                Dim toProcess As DataTable = table.Clone

                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    Using command As DbCommand = connection.CreateCommand
                        command.CommandText = "SELECT sc.PrincipalID, sc.MachineName, sc.PrincipalName, sc.LastSeen, " +
                                            "sc.LastLogIn, sc.SoftwareVersion, sc.SoftwareName, kp.GivenName as GivenName, " +
                                            "kp.Surname as Surname " +
                                            "FROM SoftwareConnections sc Join ValvivioPrincipal kp on sc.PrincipalID=kp.ID " +
                                            "WHERE sc.[PrincipalID] = @PrincipalID AND sc.[MachineName] = @MachineName AND sc.[SoftwareName] = @SoftwareName"
                        command.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, "PrincipalID", pid))
                        command.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, 50, "MachineName", machineName))
                        command.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", ApplicationName))
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                        End Try
                        ' If the open failed, nothing is filled, the merge adds nothing, and the
                        ' lookup below falls back to whatever the cache already holds.
                        If connection.State = ConnectionState.Open Then
                            Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                                adapter.Fill(toProcess)
                            End Using
                        End If
                    End Using
                End Using
                SyncLock table
                    table.Merge(toProcess, False)
                End SyncLock
                If toProcess IsNot Nothing Then
                    toProcess.Dispose()
                End If
            End If
            ' This check sits outside the CanConnect block, so the cached row is returned even
            ' when the database is unreachable.
            If table.Columns.Count = 0 Then
                Return Nothing
            Else
                Return table.Rows.Find(New Object() {pid, machineName, ApplicationName})
            End If
        End Function

        ''' <summary>
        ''' Builds a display message listing the other connections, every record except this user's
        ''' own row for this software, or returns an empty string.
        ''' </summary>
        Friend Shared Function GetSoftwareConnections(userID As Guid, softwareName As String) As String
            If Not DatabaseState.CanConnect Then
                Return String.Empty
            Else
                Dim connected As String = String.Empty
                Dim totalCount As Integer = 0

                ' NOT wraps both conditions, so the same user on different software, or another
                ' user on the same software, still appears in the list.
                Dim query As String = "SELECT PrincipalName, SoftwareName FROM SoftwareConnections WHERE NOT " +
                    "(PrincipalID = @PrincipalID AND SoftwareName = @SoftwareName)"
                Using connection As DbConnection = GetNewConnection()
                    Using command As DbCommand = GetNewCommand(query, connection, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return String.Empty
                        End Try
                        command.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, userID))
                        command.Parameters.Add(CreateParameterWithValue("@SoftwareName", DbDataType.NVarChar, 50, softwareName))
                        Using reader As DbDataReader = command.ExecuteReader
                            If reader.HasRows Then
                                Do While reader.Read()
                                    ' Only the first ten rows are formatted, but totalCount counts
                                    ' every row so the overflow note can report the rest. Example:
                                    ' 13 rows give ten lines and an overflow count of 3.
                                    If totalCount < 10 Then
                                        If reader("PrincipalName") IsNot Nothing AndAlso reader("SoftwareName") IsNot Nothing Then
                                            ' Each entry starts on a new line, indented by five
                                            ' spaces, as software name, then principal name.
                                            connected = String.Format("{0}{1}     {2} - {3}", connected, Environment.NewLine, reader("SoftwareName"), reader("PrincipalName"))
                                        End If
                                    End If
                                    totalCount += 1
                                Loop
                            End If
                        End Using
                    End Using
                End Using
                ' With no listed rows the empty string is returned and no resource text is added.
                If connected <> String.Empty Then
                    connected = String.Format(GetResource("ConnectedApplicationsUsers"), connected)
                    If totalCount > 10 Then
                        connected += String.Format(GetResource("ConnectedApplicationsUsersOver10"), totalCount - 10)
                    End If
                End If
                Return connected
            End If
        End Function

        ''' <summary>
        ''' Empties the whole database table; the cached rows stay until the next Populate removes
        ''' them.
        ''' </summary>
        Public Shared Sub ClearAllConnections()
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                ' Runs without first checking CanConnect, but a failed open still sets it False
                ' and leaves before executing.
                Using command As DbCommand = GetNewCommand("TRUNCATE TABLE [SoftwareConnections]", connection, 90)
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Forwards deletes, commits and rollbacks, plus adds whose row is already Unchanged; a row
        ''' added by Rows.Add is still Added here, so it is only announced when its later
        ''' AcceptChanges raises Commit. Plain value edits are not forwarded.
        ''' </summary>
        Private Shared Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) _
            OrElse (e.Action = DataRowAction.Delete) _
            OrElse (e.Action = DataRowAction.Rollback) _
            OrElse (e.Action = DataRowAction.Commit) Then
                RaiseEvent SoftwareConnectionChanged(sender, e)
            End If
        End Sub

        ''' <summary>
        ''' Counts only cached rows for this principal, without refreshing from the database first,
        ''' so the result reflects the last Populate or lookup.
        ''' </summary>
        Public Shared Function PrincipalSoftwareConnectionsCount(principalID As Guid) As Integer
            Return table.Select(String.Format("PrincipalID='{0}'", principalID.ToString)).Count
        End Function

    End Class

End Namespace
