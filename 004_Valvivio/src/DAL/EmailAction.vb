Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the EmailAction rows: the e-mail sent on the event, and of their EmailActionPeople links.
''' </summary>
Friend Class EmailAction

    Private Shared tableName As String = "EmailAction"
    Private Shared table As DataTable
    ''' <summary>
    ''' Its initializer runs before the Shared Sub New body, so the adapter is built before table is
    ''' filled, and CreateDataAdapter does not use table. Every caller of this class shares this one
    ''' adapter and its select connection.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        ' The select command gets its own new connection here, while the insert, update and delete
        ' commands get none, so whoever runs them must supply the connection and transaction.
        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT [EmailAction].* FROM [EmailAction] INNER JOIN TransactionSettingsEmailActions ON [EmailAction].ID = TransactionSettingsEmailActions.EmailAction_ID WHERE TransactionSettingsEmailActions.TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()
        ' This is the only parameter of the select, and Populate passes this name to Reload with
        ' the setting's ID. It picks the actions linked to one event setting through
        ' TransactionSettingsEmailActions, so a setting with no links loads no rows.
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        ' The inserted and updated rows read their new RowVersion back.
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The trailing SELECT returns the RowVersion the database gave the new row, and the
        ' adapter copies it into the row so a later update or delete can match it.
        insertCommand.CommandText = "INSERT INTO [EmailAction] ([ID], [TimeZone_ID], [DuringTimeZone], [Email], [SendPicture]) VALUES (@ID, @TimeZone_ID, @DuringTimeZone, @Email, @SendPicture); SELECT [RowVersion] FROM [EmailAction] WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SendPicture", DbDataType.Bit, 1, "SendPicture", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The update only changes the row when ID and RowVersion still equal the values that were
        ' read. If the row was changed or removed elsewhere since, no row is updated, and
        ' DbDataAdapter by default reports that as a concurrency error. ID itself is never
        ' changed, so the closing SELECT finds the row by @Original_ID.
        updateCommand.CommandText = "UPDATE [EmailAction] SET [TimeZone_ID] = @TimeZone_ID, [DuringTimeZone] = @DuringTimeZone, [Email] = @Email, [SendPicture] = @SendPicture WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM [EmailAction] WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", DbDataType.Bit, 1, "DuringTimeZone", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SendPicture", DbDataType.Bit, 1, "SendPicture", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion is compared as its 8 raw bytes, taken from the Original version of the row.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' The delete uses the same RowVersion check as the update, so deleting a row that was
        ' changed elsewhere since it was read removes nothing.
        deleteCommand.CommandText = "DELETE FROM [EmailAction] WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Reloads the e-mail actions of one event setting; JoinTransactionSettingsEmailActions.Populate calls
    ''' it after reloading the links.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' keepChanges and modifiedIDs are passed unchanged to Reload, and the lambda lets Reload
        ' ask for this setting's cached rows when it needs them.
        Reload(tableName, theAdapter, "@TransactionSettings_ID", transactionSettingsID, Function() SettingsRows(transactionSettingsID), keepChanges, modifiedIDs)
    End Sub

    ''' <summary>
    ''' The cached rows linked to the setting through TransactionSettingsEmailActions.
    ''' </summary>
    Public Shared Function SettingsRows(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' The link table and its EmailAction_ID column name tell LinkedRows which cached rows
        ' belong to the setting.
        Return LinkedRows(table, "TransactionSettingsEmailActions", "EmailAction_ID", transactionSettingsID)
    End Function

    ''' <summary>
    ''' A new row, already in the shared table (Added), or Nothing when the schema cannot be read.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Dim row As DataRow = CreateRow(tableName)
        ' Callers must check for Nothing before filling in the row.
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
        ' Rows.Find looks the row up by the table's primary key and gives Nothing when no cached
        ' row has that ID.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' The IDs of the people the action mails, as stored in EmailActionPeople; empty while the
    ''' database cannot be read.
    ''' </summary>
    Public Shared Function GetPeopleIDs(ByVal emailActionID As Guid) As List(Of Guid)
        Dim ids As New List(Of Guid)
        ' The list comes back empty both when the action has no people and when the database
        ' cannot be reached or opened, so an empty result does not tell the two apart.
        If Not DatabaseState.CanConnect Then Return ids

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return ids
            Using command As DbCommand = GetNewCommand("SELECT Person_ID FROM EmailActionPeople WHERE EmailAction_ID = @EmailAction_ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, emailActionID))
                ' Person_ID is read by position, as column 0, as a Guid.
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ids.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' Replaces the stored people of the action with personIDs, inside the transaction.
    ''' </summary>
    Public Shared Sub SavePeople(ByVal emailActionID As Guid, ByVal personIDs As IEnumerable(Of Guid), ByVal transaction As DbTransaction)
        ' Deleting every stored link first and then inserting the given IDs makes the call a full
        ' replacement. An empty personIDs leaves the action with no people, and a rollback of the
        ' caller's transaction restores the old list.
        Using command As DbCommand = GetNewCommand("DELETE FROM EmailActionPeople WHERE EmailAction_ID = @EmailAction_ID", transaction.Connection, CommandTimeout)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, emailActionID))
            command.ExecuteNonQuery()
        End Using

        ' Each ID gets its own insert, in the order given, so a repeated ID is inserted again.
        For Each personID As Guid In personIDs
            Using command As DbCommand = GetNewCommand("INSERT INTO EmailActionPeople (EmailAction_ID, Person_ID) VALUES (@EmailAction_ID, @Person_ID)", transaction.Connection, CommandTimeout)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, emailActionID))
                command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Class

End Namespace
