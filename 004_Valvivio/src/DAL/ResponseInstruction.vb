Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the ResponseInstruction rows: what the operator is told to do about the events of a setting.
''' </summary>
Friend Class ResponseInstruction

    ''' <summary>
    ''' Caches the ResponseInstruction rows of transaction settings in the shared data set and
    ''' writes them back with plain SQL. Populate reloads one setting's rows through the shared
    ''' Reload helper, and GetResponseInstruction builds the object for a setting from the first
    ''' cached row, or from nothing when none is stored. Updates and deletes carry the row's
    ''' original RowVersion, so a row changed in the database since it was read is neither
    ''' overwritten nor removed.
    ''' </summary>
    Private Shared tableName As String = "ResponseInstruction"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        ' Timeouts come from CommandTimeoutValue here; the select is the only command given a
        ' connection.
        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT * FROM [ResponseInstruction] WHERE TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        ' The inserted and updated rows read their new RowVersion back.
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        insertCommand.CommandText = "INSERT INTO [ResponseInstruction] ([ID], [TransactionSettings_ID], [Instruction], [Location], [Map_ID]) VALUES (@ID, @TransactionSettings_ID, @Instruction, @Location, @Map_ID); SELECT [RowVersion] FROM [ResponseInstruction] WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Instruction", DbDataType.NVarChar, -1, "Instruction", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Map_ID", DbDataType.UniqueIdentifier, 16, "Map_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' If the stored RowVersion no longer equals the original one, the UPDATE matches no row,
        ' and a DbDataAdapter running it reports a concurrency violation.
        updateCommand.CommandText = "UPDATE [ResponseInstruction] SET [TransactionSettings_ID] = @TransactionSettings_ID, [Instruction] = @Instruction, [Location] = @Location, [Map_ID] = @Map_ID WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM [ResponseInstruction] WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Instruction", DbDataType.NVarChar, -1, "Instruction", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Map_ID", DbDataType.UniqueIdentifier, 16, "Map_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' The eight-byte size matches a SQL Server rowversion value.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' Unlike the Reader table, rows are really removed, and only while RowVersion still holds
        ' the value that was read.
        deleteCommand.CommandText = "DELETE FROM [ResponseInstruction] WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' The lambda hands Reload this setting's cached rows, evaluated whenever Reload enumerates
        ' it.
        Reload(tableName, theAdapter, "@TransactionSettings_ID", transactionSettingsID, Function() SettingsRows(transactionSettingsID), keepChanges, modifiedIDs)
    End Sub

    Private Shared Function SettingsRows(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' The query is deferred: each enumeration reads the table again, so callers see rows added
        ' or removed since the call.
        Return From row As DataRow In ds.Tables(tableName)
               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID)
               Select row
    End Function

    ''' <summary>
    ''' The ResponseInstruction of the setting, loaded first; a setting with none stored gets a new,
    ''' empty one. Nothing when the database cannot be read.
    ''' </summary>
    Public Shared Function GetResponseInstruction(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As Global.Valvivio.ResponseInstruction
        Populate(transactionSettings.ID)
        ' Checks the schema rather than whether the reload worked: once the columns are known, a
        ' failed reload still answers from the cache.
        If table.Columns.Count = 0 Then Return Nothing

        ' Should a setting hold several rows, the first in table order is used.
        Dim row As DataRow = SettingsRows(transactionSettings.ID).FirstOrDefault()
        ' This method adds no row to the table for the new object.
        If row Is Nothing Then Return New Global.Valvivio.ResponseInstruction(transactionSettings)
        Return New Global.Valvivio.ResponseInstruction(row, transactionSettings)
    End Function

    ''' <summary>
    ''' A new row of the setting, already in the shared table (Added), or Nothing when the schema
    ''' cannot be read.
    ''' </summary>
    Public Shared Function Create(ByVal transactionSettingsID As Guid) As DataRow
        Dim row As DataRow = CreateRow(tableName, "TransactionSettings_ID", transactionSettingsID)
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        SaveRow(tableName, row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Looks up by primary key across all settings without loading anything first, so a row not
        ' yet populated is not found.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

End Class

End Namespace
