Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Same pattern as EPlexOperation, but scoped to one gateway. One shared table holds rows from
''' every gateway refreshed so far.
''' </summary>
Friend Class GatewayEPlexOperation

    Public Shared Event OperationChanged(ByVal e As DataRowChangeEventArgs)

    Private Shared ReadOnly theAdapter As DbDataAdapter
    Private Shared ReadOnly tableName As String = "GatewayEPlexOperation"
    Private Shared table As DataTable
    Shared Sub New()

        ' The adapter must exist before the table is created, and the table must exist before the
        ' handler is attached. A failed schema pull leaves zero columns for a later retry.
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

        ' Both branches are limited to @Gateway_ID. The DeviceID 0 branch has no site or session
        ' filter and returns a NULL EPlexDoor_ID.
        selectCommand.CommandText = "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, EPlexDoor.ID AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                    "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                    "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                    "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                    "INNER JOIN EPlexDoor WITH (NOLOCK) ON EPlexDoor.Device_ID = TD.DeviceID " &
                                    "INNER JOIN DoorGroup DG WITH (NOLOCK) ON DG.ID = EPlexDoor.DoorGroup_ID " &
                                    "INNER JOIN ValvivioPrincipalWorkingSites KPS WITH (NOLOCK) ON KPS.Site_ID = DG.Site_ID " &
                                    "WHERE EPlexDoor.Deleted = 0 " &
                                    "AND TD.ResponseDateTime > @DateTime " &
                                    "AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                                    "AND KPS.Session_ID = @Session_ID " &
                                    "AND Trans.OPERATIONID >= 72 " &
                                    "AND Gateway.ID = @Gateway_ID " &
                                    "UNION " &
                                    "SELECT TD.TransactionDeviceID, Trans.OPERATIONID, TD.TRANSACTIONSTATUSID, TD.TransactionDateTime, NULL AS EPlexDoor_ID, Gateway.ID AS Gateway_ID, TD.ReceiveProgress " &
                                    "FROM TRANSACTIONS Trans WITH (NOLOCK) " &
                                    "INNER JOIN TransactionDevice TD WITH (NOLOCK) ON TD.TransactionRequestID = Trans.TransactionRequestID " &
                                    "INNER JOIN Gateway WITH (NOLOCK) ON Gateway.Number = TD.HubID " &
                                    "WHERE td.DeviceID = 0 " &
                                    "AND Trans.OPERATIONID >= 72 " &
                                    "AND TD.ResponseDateTime > @DateTime " &
                                    "AND Gateway.ID = @Gateway_ID " &
                                    "ORDER BY TD.TransactionDeviceID DESC"

        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Gateway_ID", DbDataType.UniqueIdentifier, 16, "Gateway_ID", DataRowVersion.Current, False, ParameterDirection.Input))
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
    Public Shared Function OperationsPopulate(ByVal Gateway_ID As Guid, Optional ByVal KeepChanges As Boolean = False) As Boolean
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

        ' Parameter values are shared by all callers. The lock keeps one thread's gateway, session
        ' and time from mixing with another's. The early Returns inside still release the lock.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            theAdapter.SelectCommand.Parameters("@Session_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).SessionID
            theAdapter.SelectCommand.Parameters("@Gateway_ID").Value = Gateway_ID
            ' Only responses after now minus five minutes are returned. At 09:10:00 UTC the cutoff
            ' is 09:05:00.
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
                           Where Object.Equals(row("Gateway_ID"), Gateway_ID)
        ' Only this gateway's cached rows are candidates. Rows of other gateways are missing from
        ' newTable and must not be removed by this refresh. ToArray allows removal while looping.
        For Each row As DataRow In queryDeleted.ToArray
            If newTable.Rows.Find(row!TransactionDeviceID) Is Nothing Then

                ' Raised before Remove while the row can still be read. Row_Changed does not
                ' forward Delete actions.
                RaiseEvent OperationChanged(New DataRowChangeEventArgs(row, DataRowAction.Delete))
                ds.Tables(tableName).Rows.Remove(row)
            End If
        Next
        End SyncLock

        'Merge. We're locking a changing object so there is a risk of a deadlock. 
        '  We didn't call this with the ds.tables(xx) object locked so there shoudln't be any other locked resources on this thread.
        '  We'll need to via an object first. We can't lock a changing resource like ds.Tables(tableName) though...
        SyncLock ds.Tables(tableName)
            ' Server values overwrite rows matched on TransactionDeviceID, and new rows are added,
            ' raising RowChanged.
            ds.Tables(tableName).Merge(newTable, False)
        End SyncLock

        Return True
    End Function

#End Region

    ''' <summary>
    ''' The filter is needed because the shared table also holds rows for other gateways. A failed
    ''' refresh still yields the cached rows.
    ''' </summary>
    Public Shared Function GetOperations(ByVal gate As Valvivio.Gateway) As IEnumerable(Of Valvivio.EPlexOperation)

        OperationsPopulate(gate.ID)

        ' No schema was ever pulled, so there is nothing to read.
        If table.Columns.Count = 0 Then Return {}

        Return From d In ds.Tables(tableName).Rows
               Where d.RowState <> DataRowState.Deleted AndAlso Object.Equals(d("Gateway_ID"), gate.ID)
               Select New Valvivio.EPlexOperation(d)
    End Function


#Region "Table Maintenance"

    Private Shared Sub OperationsCreateTableAndFillSchema()
        table = ds.Tables.Add(tableName)

        OperationsFillSchema()
    End Sub

    ''' <summary>
    ''' TOP 0 fetches columns only. A failed open sets CanConnect False, which blocks later calls in
    ''' this class.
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
                ' Find and Merge match rows on this key.
                key(0) = table.Columns("TransactionDeviceID")
                ' EPlexDoor_ID must accept NULL from the DeviceID 0 branch, or Fill rejects those
                ' rows.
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
        ' Because And binds tighter than OrElse, only Add events for rows already Unchanged are
        ' forwarded, along with Rollback, Commit and Change.
        If e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged _
            OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit _
            OrElse e.Action = DataRowAction.Change Then

            RaiseEvent OperationChanged(e)
        End If
    End Sub

#End Region

#Region "Delete Timed out Data"

    Friend Shared Sub Delete(ByVal gate As Valvivio.Gateway)
        If DatabaseState.CanConnect = False Then Return

        ' HubID holds the gateway number, as in the Gateway join in the select, so the number is
        ' passed rather than the ID. TransactionDevice is deleted last because the first two
        ' statements join to it.
        Dim sql As String = "DELETE FROM Trans FROM TRANSACTIONS Trans INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = Trans.TransactionRequestID WHERE TD.HubID = @Gateway_Number; " &
                            "DELETE FROM TR FROM TransactionRequest TR INNER JOIN TransactionDevice TD ON TD.TransactionRequestID = TR.TransactionRequestID WHERE TD.HubID = @Gateway_Number; " &
                            "DELETE FROM TransactionDevice WHERE HubID = @Gateway_Number;"

        Using con As DbConnection = GetNewConnection,
            cmd As DbCommand = GetNewCommand(sql, con, 90)

            cmd.Parameters.Add(CreateParameterWithValue("@Gateway_Number", DbDataType.Int, 4, gate.Number))

            Try
                con.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try


            ' Errors from the statements are not caught and reach the caller. Cached rows are
            ' cleared on the next populate for this gateway.
            cmd.ExecuteNonQuery()
        End Using

    End Sub

#End Region


End Class
End Namespace
