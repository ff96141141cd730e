Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the CustomTransactionName rows: the names the installation gives to event
''' types, one per event type and device type (the table's key).
''' </summary>
Friend Class CustomTransactionName

    ''' <summary>
    ''' Name of the table and the key passed to the shared helpers that build its schema, create
    ''' rows, add rows and save rows.
    ''' </summary>
    Private Shared tableName As String = "CustomTransactionName"
    ''' <summary>
    ''' Shared cache of the rows. Populate locks on this object while it prunes and merges rows.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Built once, as a field initializer. Its select command keeps one connection for every
    ''' reload, so Populate serialises use of it with a lock.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' If the schema cannot be read here, the table stays without columns. Populate then tries
    ''' FillSchema again, and Rows returns nothing until it succeeds.
    ''' </summary>
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT * FROM CustomTransactionName"
        selectCommand.Connection = GetNewConnection()
        adapter.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The trailing SELECT returns the RowVersion the server assigned. The adapter writes it
        ' back into the row, so the row's next update or delete can match on it.
        insertCommand.CommandText = "INSERT INTO CustomTransactionName (TransactionType, DeviceType, Name) VALUES (@TransactionType, @DeviceType, @Name); " &
                                    "SELECT [RowVersion] FROM CustomTransactionName WHERE TransactionType = @TransactionType AND DeviceType = @DeviceType"
        insertCommand.Parameters.Add(CreateParameter("@TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' Optimistic concurrency: the WHERE clause matches the original key and the original
        ' RowVersion. If another writer changed the row, no row is affected and the adapter
        ' reports a concurrency error instead of overwriting. The second SELECT then refreshes
        ' RowVersion.
        updateCommand.CommandText = "UPDATE CustomTransactionName SET Name = @Name WHERE TransactionType = @Original_TransactionType AND DeviceType = @Original_DeviceType AND [RowVersion] = @Original_RowVersion; " &
                                    "SELECT [RowVersion] FROM CustomTransactionName WHERE TransactionType = @Original_TransactionType AND DeviceType = @Original_DeviceType"
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion is sent as binary of 8 bytes, the size of a server rowversion value.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' Delete also requires the original RowVersion, so a row changed elsewhere since it was
        ' read is not removed.
        deleteCommand.CommandText = "DELETE FROM CustomTransactionName WHERE TransactionType = @Original_TransactionType AND DeviceType = @Original_DeviceType AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_TransactionType", DbDataType.Int, 4, "TransactionType", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Reloads all names; names gone from the database leave the cache, except unsaved ones. With
    ''' keepChanges the local edits win.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)
        ' Without a database the cache is left exactly as it was.
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        ' Clone copies the schema, including the primary key, but no rows, so source.Rows.Find can
        ' look rows up by key below.
        Dim source As DataTable = table.Clone()
        SyncLock theAdapter.SelectCommand
            ' If the connection cannot be opened, nothing is changed.
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                theAdapter.Fill(source)
            Finally
                ' Closed in Finally so a failed Fill does not leave the shared connection open for
                ' the next call.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        SyncLock table
            ' ToArray takes a snapshot, because removing rows while enumerating the live
            ' collection would throw.
            For Each row As DataRow In table.Rows.Cast(Of DataRow)().ToArray()
                ' Added rows are not in the database yet and Deleted rows still await their
                ' DELETE. Both are kept so pending saves are not lost.
                If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
                ' Remove drops the row from the cache without marking it deleted, so no DELETE is
                ' sent for it later.
                If source.Rows.Find(New Object() {row("TransactionType"), row("DeviceType")}) Is Nothing Then table.Rows.Remove(row)
            Next
            ds.Merge(source.Rows.Cast(Of DataRow)().ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    Public Shared Function Rows() As IEnumerable(Of DataRow)
        ' With no schema loaded, there is nothing to enumerate.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
        ' Rows marked deleted stay in the table until their deletion is accepted, so they are
        ' filtered out here.
        Return From row As DataRow In table Where row.RowState <> DataRowState.Deleted Select row
    End Function

    ''' <summary>
    ''' A new name row for the event type of the device type, in the shared table (Added); Nothing
    ''' when the schema cannot be read.
    ''' </summary>
    Public Shared Function Create(ByVal transactionType As Integer, ByVal deviceType As Integer) As DataRow
        Dim row As DataRow = CreateRow(tableName, "TransactionType", transactionType, "DeviceType", deviceType)
        ' The row is added to the shared table only when one was created.
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    Public Shared Function Find(ByVal transactionType As Integer, ByVal deviceType As Integer) As DataRow
        ' Key values must follow the key order, TransactionType then DeviceType. Returns Nothing
        ' when no row has that key.
        Return table.Rows.Find(New Object() {transactionType, deviceType})
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Runs inside the caller's transaction. AcceptChanges is a separate call, so the row keeps
        ' its pending state until the caller makes that call.
        SaveRow(tableName, row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

End Class

End Namespace
