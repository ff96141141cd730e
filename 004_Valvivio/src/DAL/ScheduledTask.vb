Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Keeps the cached ScheduledTask table (the scheduled database backups and mailed transaction
''' reports the agent runs) in step with the database.
''' </summary>
Friend Class ScheduledTask

    ''' <summary>
    ''' Keeps a shared cache of all ScheduledTask rows and writes them back through one adapter
    ''' whose insert and update run stored procedures. Populate fetches the whole table, removes
    ''' cached tasks the database no longer has and raises TaskRemoved with each one's ID, merges
    ''' the fetched rows, then raises TaskAdded for tasks the cache did not hold before.
    ''' GetScheduledTasks runs Populate on every call before wrapping the rows, and Save adds a new
    ''' row to the cache before writing it.
    ''' </summary>
    Public Shared Event TaskAdded(ByVal row As DataRow)
    Public Shared Event TaskRemoved(ByVal id As Guid)

#Region " Dataset creation code "

    Private Shared ReadOnly tableName As String = "ScheduledTask"

    Private Shared ReadOnly theAdapter As DbDataAdapter = CreateScheduledTaskDataAdapter()
    ''' <summary>
    ''' Shared field initializers run in declaration order, so tableName is set before this line
    ''' reads it and the adapter is built first; moving this field above tableName would pass
    ''' Nothing.
    ''' </summary>
    Private Shared ReadOnly table As DataTable = CreateTableAndFillSchema(tableName)

    Private Shared Function CreateScheduledTaskDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' No filter: every task is read on each reload, in name order.
        selectCommand.CommandText = "SELECT * FROM ScheduledTask ORDER BY [Name]"
        selectCommand.Connection = GetNewConnection()
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertScheduledTask"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        AddValueParameters(insertCommand)
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateScheduledTask"
        updateCommand.CommandType = CommandType.StoredProcedure
        ' The update sends the same value columns as the insert but no current @ID;
        ' UpdateScheduledTask is given the row only by its original ID and RowVersion.
        AddValueParameters(updateCommand)
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' The task's run record goes with it.
        deleteCommand.CommandText = "DELETE FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @Original_ID; " &
                                    "DELETE FROM ScheduledTask WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion"
        ' Both statements read this one parameter, so the run record is deleted by task ID even
        ' when the RowVersion check makes the second DELETE match nothing.
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Every parameter here takes the current value of its column, and the same list serves both
    ''' insert and update.
    ''' </summary>
    Private Shared Sub AddValueParameters(ByVal command As DbCommand)
        command.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@RunTime", DbDataType.Int, 4, "RunTime", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@RunDays", DbDataType.Int, 4, "RunDays", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TransactionReport_ID", DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@ReportFormat", DbDataType.Int, 4, "ReportFormat", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@DeleteDays", DbDataType.Int, 4, "DeleteDays", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PurgeEventsDays", DbDataType.Int, 4, "PurgeEventsDays", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PurgeLogsDays", DbDataType.Int, 4, "PurgeLogsDays", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PurgeVisitsDays", DbDataType.Int, 4, "PurgeVisitsDays", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@CompressDatabase", DbDataType.Bit, 1, "CompressDatabase", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    End Sub

#End Region

    ''' <summary>
    ''' Reloads the table. Tasks new on the server raise TaskAdded after the merge; tasks gone
    ''' from it raise TaskRemoved and leave the cache, unless they are added here and not saved.
    ''' With keepChanges, local edits survive the merge.
    ''' </summary>
    Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone keeps the columns and primary key, so Rows.Find below works on the fetched rows.
        Dim fresh As DataTable = table.Clone

        ' The lock keeps two reloads from using the shared select command and its connection at
        ' once.
        SyncLock theAdapter.SelectCommand
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fresh)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' ToArray snapshots the rows because the loop removes some of them from table.
        For Each row As DataRow In table.Rows.Cast(Of DataRow).ToArray
            ' Unsaved new rows are kept, and rows pending deletion are skipped, because reading a
            ' field of a Deleted row throws.
            If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
            If fresh.Rows.Find(row("ID")) Is Nothing Then
                ' Raised before the row leaves the cache and outside the lock, so a handler runs
                ' while the row is still present.
                RaiseEvent TaskRemoved(CType(row("ID"), Guid))
                SyncLock table
                    table.Rows.Remove(row)
                End SyncLock
            End If
        Next

        Dim newIDs As New List(Of Guid)
        For Each row As DataRow In fresh.Rows
            ' Collected before the merge, since afterwards every fetched ID would be found in
            ' table.
            If table.Rows.Find(row("ID")) Is Nothing Then newIDs.Add(CType(row("ID"), Guid))
        Next

        SyncLock table
            ' Without keepChanges the fetched values replace local edits of the matching rows;
            ' columns that table lacks are ignored.
            table.Merge(fresh, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        For Each id As Guid In newIDs
            ' The row handed to TaskAdded is the one now in table, not the copy in fresh.
            Dim row As DataRow = table.Rows.Find(id)
            If row IsNot Nothing Then RaiseEvent TaskAdded(row)
        Next
    End Sub

    Public Shared Function GetScheduledTasks() As IEnumerable(Of Valvivio.ScheduledTask)
        Populate()
        ' An empty result when the schema is still unknown, as when the database could not be
        ' reached on first use.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.ScheduledTask)
        Return table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).Select(Function(r) New Valvivio.ScheduledTask(r)).ToList
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' A row from Create that was never added is put in the cache first, so saving it needs no
        ' separate add step.
        If row.RowState = DataRowState.Detached Then AddRow(row, tableName)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Friend Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

End Class
End Namespace
