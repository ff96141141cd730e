Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the Escalation rows: the outputs set and the e-mail sent while an event is left unanswered.
''' </summary>
Friend Class Escalation

    Private Shared tableName As String = "Escalation"
    Private Shared table As DataTable
    ''' <summary>
    ''' Its initializer runs before the Shared Sub New body, so the adapter exists before table is
    ''' filled; CreateDataAdapter does not touch table.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT [Escalation].* FROM [Escalation] INNER JOIN TransactionSettingsEscalations ON [Escalation].ID = TransactionSettingsEscalations.Escalation_ID WHERE TransactionSettingsEscalations.TransactionSettings_ID = @TransactionSettings_ID"
        ' The select gets a connection of its own. The other three commands are left without one
        ' and get it from whoever runs them.
        selectCommand.Connection = GetNewConnection()
        ' The select returns only the escalations linked to one event setting. Populate hands this
        ' name and the setting's ID to Reload.
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        ' The inserted and updated rows read their new RowVersion back.
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' Besides the escalation, the same batch adds an EscalationStatus row keyed by the new ID,
        ' so saving an escalation through this adapter also creates its status row. The closing
        ' SELECT hands the fresh RowVersion back to the adapter.
        insertCommand.CommandText = "INSERT INTO [Escalation] ([ID], [TimeZone_ID], [DuringTimeZone], [AuxiliaryOutputTime], [EmailTime], [Email]) VALUES (@ID, @TimeZone_ID, @DuringTimeZone, @AuxiliaryOutputTime, @EmailTime, @Email); INSERT INTO [EscalationStatus] ([Escalation_ID]) VALUES (@ID); SELECT [RowVersion] FROM [Escalation] WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, True, ParameterDirection.Input))
        ' AuxiliaryOutputTime and EmailTime are passed as 4-byte integers taken from the row's
        ' current values.
        insertCommand.Parameters.Add(CreateParameter("@AuxiliaryOutputTime", DbDataType.Int, 4, "AuxiliaryOutputTime", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@EmailTime", DbDataType.Int, 4, "EmailTime", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The WHERE clause on ID and the original RowVersion makes the update optimistic. A row
        ' changed elsewhere after it was read matches nothing, and DbDataAdapter then by default
        ' raises a concurrency error instead of overwriting it.
        updateCommand.CommandText = "UPDATE [Escalation] SET [TimeZone_ID] = @TimeZone_ID, [DuringTimeZone] = @DuringTimeZone, [AuxiliaryOutputTime] = @AuxiliaryOutputTime, [EmailTime] = @EmailTime, [Email] = @Email WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM [Escalation] WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AuxiliaryOutputTime", DbDataType.Int, 4, "AuxiliaryOutputTime", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EmailTime", DbDataType.Int, 4, "EmailTime", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Original version values are used, so the comparison checks what was read, not what was
        ' edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' The delete removes only the Escalation row; nothing in this command touches the
        ' EscalationStatus row the insert added.
        deleteCommand.CommandText = "DELETE FROM [Escalation] WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Reloads the escalations of one event setting; JoinTransactionSettingsEscalations.Populate calls
    ''' it after reloading the links.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' The lambda defers the lookup of the setting's cached rows until Reload asks for them;
        ' keepChanges and modifiedIDs are handed through unchanged.
        Reload(tableName, theAdapter, "@TransactionSettings_ID", transactionSettingsID, Function() SettingsRows(transactionSettingsID), keepChanges, modifiedIDs)
    End Sub

    ''' <summary>
    ''' The cached rows linked to the setting through TransactionSettingsEscalations.
    ''' </summary>
    Public Shared Function SettingsRows(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' LinkedRows gets the link table and its Escalation_ID column so it can pick the setting's
        ' escalations from the shared table.
        Return LinkedRows(table, "TransactionSettingsEscalations", "Escalation_ID", transactionSettingsID)
    End Function

    ''' <summary>
    ''' A new row, already in the shared table (Added), or Nothing when the schema cannot be read.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Dim row As DataRow = CreateRow(tableName)
        ' A Nothing row is returned as it is, so callers must check it before use.
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        ' This is for a row created elsewhere; Create already adds its own row, so that row does
        ' not need adding again.
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' The shared adapter is passed in, so its RowVersion checks apply to this row's save.
        SaveRow(tableName, row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' The cached table is searched by primary key, and an ID not in the cache gives Nothing.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

End Class

End Namespace
