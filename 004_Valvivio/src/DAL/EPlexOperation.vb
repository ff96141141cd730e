Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Keeps the shared "EPlexOperation" table in ds in step with recent server transactions for the
''' signed-in principal's working sites, and raises OperationChanged for rows added, changed or
''' removed.
''' </summary>
Friend Class EPlexOperation

    Public Shared Event OperationChanged(ByVal e As DataRowChangeEventArgs)

    Private Shared ReadOnly theAdapter As DbDataAdapter
    Private Shared ReadOnly tableName As String = "EPlexOperation"
    Private Shared table As DataTable
    Shared Sub New()

        ' The adapter must exist before the table is created, and the table must exist before the
        ' handler can be attached. If the schema pull fails here, the table stays at zero columns
        ' and OperationsPopulate retries it.
        theAdapter = CreateServerPackageDataAdapter()
        OperationsCreateTableAndFillSchema()

        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

#Region "Data Adapters"

    Private Shared Function CreateServerPackageDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' The first branch returns door transactions for sites in the principal's current session.
        ' The second returns DeviceID 0 rows with no site filter and a NULL EPlexDoor_ID. UNION
        ' drops rows repeated across the two branches, and the newest TransactionDeviceID comes
        ' first.
        selectCommand.CommandText = "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, EPlexDoor.ID AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                    "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                    "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                    "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                    "INNER JOIN EPlexDoor WITH (NOLOCK) ON EPlexDoor.Device_ID = TD.DeviceID " &
                                    "INNER JOIN DoorGroup DG WITH (NOLOCK) ON DG.ID = EPlexDoor.DoorGroup_ID " &
                                    "INNER JOIN ValvivioPrincipalWorkingSites KPS WITH (NOLOCK) ON KPS.Site_ID = DG.Site_ID " &
                                    "WHERE EPlexDoor.Deleted = 0 " &
                                    "AND TD.ResponseDateTime > @DateTime " &
                                    "AND Trans.OPERATIONID >= 72 " &
                                    "AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                                    "AND KPS.Session_ID = @Session_ID " &
                                    "UNION " &
                                    "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, NULL AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                    "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                    "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                    "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                    "WHERE td.DeviceID = 0 " &
                                    "AND Trans.OPERATIONID >= 72 " &
                                    "AND TD.ResponseDateTime > @DateTime " &
                                    "ORDER BY TD.TransactionDeviceID DESC"

        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@DateTime", DbDataType.DateTime, 8, "[DateTime]", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.SelectCommand = selectCommand

        Return adapter
    End Function

#End Region

#Region "Populate Table(s)"

    ''' <summary>
    ''' Returns False without touching the table when the database is marked unreachable, the schema
    ''' cannot be pulled, the connection fails or Fill throws.
    ''' </summary>
    Public Shared Function OperationsPopulate(Optional ByVal KeepChanges As Boolean = False) As Boolean
        If DatabaseState.CanConnect = False Then Return False

        'If column count is zero then no schema has been pulled yet.
        If table.Columns.Count = 0 Then
            If OperationsFillSchema() = False Then
                Return False
            End If
        End If

        'Let's fill into a new table so we can safely merge it with the original table in a thread/timing safe way.
        '  not having the entire table locked should stop all manner of deadlocks. 
        '  Not sure if I trust the merge function but let's try it and see.
        Dim newTable As DataTable = ds.Tables(tableName).Clone

        ' The command and its parameter values are shared by every caller. The lock keeps two
        ' threads from interleaving principal, session and time values. The early Returns inside
        ' still release the lock.
        SyncLock theAdapter.SelectCommand
            ' DirectCast throws if the thread principal is not a ValvivioPrincipal.
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            theAdapter.SelectCommand.Parameters("@Session_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).SessionID
            ' Only responses from the last five minutes are kept. At 14:30:00 UTC the value is the
            ' same date at 14:25:00, so rows age out of the table on a later refresh.
            theAdapter.SelectCommand.Parameters("@DateTime").Value = Format(Date.UtcNow.AddMinutes(-5), "yyyy-MM-dd HH:mm:ss")

            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return False

            Try
                'There is a bug in Fill when adding new rows from the server.
                '  Sometimes it won't identify whether the row is null, not null, and/or read-only for it's primary key columns.
                'It's probably related to timing of our ds edits and the change in status so we'll catch those cases.
                theAdapter.Fill(newTable)
            Catch ex As Exception
                LogError(ex.ToString)
                Return False
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        'Remove operations that are 
        SyncLock ds.Tables(tableName)
        Dim queryDeleted = From row As DataRow In ds.Tables(tableName)
        ' ToArray takes a snapshot so rows can be removed while looping.
        For Each row As DataRow In queryDeleted.ToArray
            If newTable.Rows.Find(row!TransactionDeviceID) Is Nothing Then

                ' Raised here because Row_Changed never forwards Delete actions. It runs before
                ' Remove while the row is still attached and its values can be read.
                RaiseEvent OperationChanged(New DataRowChangeEventArgs(row, DataRowAction.Delete))
                ds.Tables(tableName).Rows.Remove(row)
            End If
        Next
        End SyncLock

        'Merge. We're locking a changing object so there is a risk of a deadlock. 
        '  We didn't call this with the ds.tables(xx) object locked so there shoudln't be any other locked resources on this thread.
        '  We'll need to via an object first. We can't lock a changing resource like ds.Tables(tableName) though...
        SyncLock ds.Tables(tableName)
            ' With preserveChanges False, server values overwrite cached rows matched on
            ' TransactionDeviceID and unmatched rows are added. The resulting RowChanged events
            ' reach Row_Changed.
            ds.Tables(tableName).Merge(newTable, False)
        End SyncLock

        Return True
    End Function

#End Region

    ''' <summary>
    ''' The Populate result is ignored, so after a failed refresh the caller gets the rows already
    ''' cached. The query is lazy and builds objects only when enumerated.
    ''' </summary>
    Public Shared Function GetOperations() As IEnumerable(Of Valvivio.EPlexOperation)

        OperationsPopulate()

        ' Zero columns means no schema was ever pulled, so there are no rows to read.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.EPlexOperation)()

        Return From d In ds.Tables(tableName).Rows Select New Valvivio.EPlexOperation(d)
    End Function


#Region "Table Maintenance"

    Private Shared Sub OperationsCreateTableAndFillSchema()
        table = ds.Tables.Add(tableName)

        OperationsFillSchema()
    End Sub

    ''' <summary>
    ''' TOP 0 returns column metadata only. After a failed open, CanConnect stays False and every
    ''' later call in this class returns early.
    ''' </summary>
    Friend Shared Function OperationsFillSchema() As Boolean

        If DatabaseState.CanConnect = False Then Return False

        Using con As DbConnection = GetNewConnectionNoSQLServerCheck(),
            Adapter As DbDataAdapter = GetNewDataAdapter("SELECT TOP 0 TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, EPlexDoor.ID AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                    "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                    "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                    "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                    "INNER JOIN EPlexDoor WITH (NOLOCK) ON EPlexDoor.Device_ID = TD.DeviceID " &
                                    "FOR BROWSE ", con, 90)

            Try
                con.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            End Try


            Try
                Adapter.FillSchema(table, SchemaType.Source)

                'Manually set primary key
                'The write-in tool does not give us a primary key which throws Fill() on 7 when change tracking conflicts with a new row on the server
                'It's rare but we might see it.
                Dim key(1) As DataColumn
                ' Rows.Find and Merge both need this key. Without it Find throws and Merge cannot
                ' match server rows to cached ones.
                key(0) = table.Columns("TransactionDeviceID")
                ' EPlexDoor_ID must accept nulls because the DeviceID 0 branch of the select
                ' returns NULL for it, and Fill would otherwise reject those rows.
                table.PrimaryKey = key

                'Fix null
                table.Columns("EPlexDoor_ID").AllowDBNull = True

            Catch ex As Exception
                'We don't log the issue here. This fires on startup every time we have a network drive map open. 
                '  After failure we leave the column as zero so we'll just try again and fail quietly in the IDE. 
                '  rather than throwing error messages in the regular Valvivio application.
                Return False
            End Try
        End Using

        Return True
    End Function

#End Region


#Region "Event Handlers"

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' And binds tighter than OrElse. Add events are forwarded only for rows arriving already
        ' Unchanged, as from Fill or Merge. Rows added locally in the Added state are not
        ' forwarded.
        If e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged _
            OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit _
            OrElse e.Action = DataRowAction.Change Then

            RaiseEvent OperationChanged(e)
        End If
    End Sub

#End Region

#Region "Delete Timed out Data"

    ''' <summary>
    ''' Clears every stored transaction on the server, not only those shown in this table. The
    ''' cached rows leave on the next populate.
    ''' </summary>
    Friend Shared Sub Delete()
        If DatabaseState.CanConnect = False Then Return

        Dim sql As String = "DELETE FROM TRANSACTIONS; " &
                            "DELETE FROM TransactionRequest; " &
                            "DELETE FROM TransactionDevice;"

        Using con As DbConnection = GetNewConnection,
            cmd As DbCommand = GetNewCommand(sql, con, 90)

            Try
                con.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try


            ' Errors from the statements themselves are not caught here and reach the caller.
            cmd.ExecuteNonQuery()
        End Using


    End Sub

    Friend Shared Sub Delete(ByVal door As Valvivio.EPlexDoor)
        If DatabaseState.CanConnect = False Then Return

        ' TransactionDevice must be deleted last, because the first two statements find their rows
        ' by joining to it.
        Dim sql As String = "DELETE FROM Trans FROM TRANSACTIONS Trans INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = Trans.TransactionRequestID WHERE TD.DeviceID = @DeviceID; " &
                            "DELETE FROM TR FROM TransactionRequest TR INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = TR.TransactionRequestID WHERE TD.DeviceID = @DeviceID; " &
                            "DELETE FROM TransactionDevice WHERE DeviceID = @DeviceID;"

        Using con As DbConnection = GetNewConnection,
            cmd As DbCommand = GetNewCommand(sql, con, 90)

            cmd.Parameters.Add(CreateParameterWithValue("@DeviceID", DbDataType.Int, 4, door.DeviceID))

            Try
                con.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try


            cmd.ExecuteNonQuery()
        End Using

    End Sub

#End Region

End Class
End Namespace
