Imports System.Data.Common
Imports Valvivio.Enums
Namespace DAL
Friend Class JoinTransactionSettingsCommandActions

#Region " Declarations "
    Protected Shared tableName As String = "TransactionSettingsCommandActions"
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter is shared by every call on this class.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
#End Region

    'Create the TransactionSettingsCommandActions adapter object
    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()
        Dim command As DbCommand

        'Create the TransactionSettingsCommandActions select command
        command = GetNewCommand(90)
        command.CommandText = "SELECT * FROM TransactionSettingsCommandActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
        command.Connection = GetNewConnection()
        command.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = command

        'Create the TransactionSettingsCommandActions insert command
        command = GetNewCommand(90)
        command.CommandText = "InsertTransactionSettingsCommandActions"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = command

        'Create the TransactionSettingsCommandActions update command
        command = GetNewCommand(90)
        command.CommandText = "UpdateTransactionSettingsCommandActions"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The Original versions locate the stored row, because the key columns themselves may have
        ' changed.
        command.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Original_CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = command

        'Create the TransactionSettingsCommandActions delete command
        command = GetNewCommand(90)
        ' A deleted row has no Current version, so only Original values can be bound here.
        command.CommandText = "DELETE FROM TransactionSettingsCommandActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND CommandAction_ID = @Original_CommandAction_ID"
        command.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Original_CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = command

        Return adapter

    End Function

#Region "Constructors and Initialize"

    ''' <summary>
    ''' The table schema is built once, when the class is first used.
    ''' </summary>
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

#End Region

#Region "Populate"

    ''' <summary>
    ''' Gets all the transactionSettingsCommandActions from the database filtered by transactionSettingsID
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        ' Loading the schema only while the table has no columns keeps columns from being added
        ' again on every call.
        If table.Columns.Count = 0 Then  'if because otherwise it seems that adding a column everytime even if the column is already there
            If Not FillSchema(table) Then Exit Sub
        End If

        'get all the transactionSettingsCommandActions that already exist
        If Not (keepChanges And wasModified) Then
            ' Clone copies the schema, including the primary key, so the table starts empty and
            ' can be searched with Rows.Find.
            Dim fillTable As DataTable = ds.Tables(tableName).Clone
            ' The adapter and its parameter are shared by all callers. Setting the ID and filling
            ' must not interleave.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' After this, Populate exits at the CanConnect check without trying again. The
                    ' command actions are not loaded either.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(fillTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'delete the ones that no longer have a assiociation with the transactionSettings
            Dim deletedRows = From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted _
                              AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID) Select row
            ' ToArray takes a snapshot first, because rows are removed from the same table inside
            ' the loop.
            For Each row As DataRow In deletedRows.ToArray
                ' Fill uses the primary key of the cloned table, so a row in memory is kept only
                ' if both IDs are in the rows just loaded.
                If fillTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("CommandAction_ID")}) Is Nothing Then
                    RaiseEvent RowDeletedEvent(row("TransactionSettings_ID"), row("CommandAction_ID"))
                    ' Remove takes the row out without marking it Deleted, so a later save sends
                    ' no delete for it.
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            'Add the new ones
            Dim newRows As List(Of DataRow) = New List(Of DataRow)(From row As DataRow In fillTable.Rows _
                              Where deletedRows.FirstOrDefault(Function(x) Object.Equals(x("CommandAction_ID"), row("CommandAction_ID"))) Is Nothing _
                              Select row)

            'raise the row added event for each transactionSettingsCommandActions
            For Each row In newRows

                ' Handlers are called before the merge, so the row is not yet in the dataset
                ' table.
                RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("CommandAction_ID"))

            Next

            'merge the rows
            SyncLock ds.Tables(tableName)
                ' keepChanges is passed as preserveChanges. Columns missing from the dataset table
                ' are ignored.
                ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If

        'Populate the commmand actions of this command
        CommandAction.Populate(transactionSettingsID, False, Nothing)

    End Sub

#End Region

#Region "Create/Add/Delete"

    ''' <summary>
    ''' Create a new transactionSettingsCommandActions
    ''' </summary>
    Public Shared Function Create(ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("TransactionSettings_ID") = transactionSettingsID
        row("CommandAction_ID") = commandActionID
        Return row
    End Function

    ''' <summary>
    ''' Add a new transactionSettingsCommandActions to the dataset
    ''' </summary>
    ''' <remarks>replaces the contains and the throw since both of them iterate the table when searching for the row</remarks>
    Public Shared Sub Add(ByVal row As DataRow)
        Dim needsAdding As Boolean = row.RowState = DataRowState.Detached
        Dim contains = ds.Tables(tableName).Rows.Contains(New Object() {row.Item("TransactionSettings_ID"), row.Item("CommandAction_ID")})
        ' A detached row is added only if no row has the same two IDs. A duplicate is ignored
        ' without an error.
        If needsAdding And Not contains Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Delete a transactionSettingsCommandActions from the dataset
    ''' </summary>
    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

#End Region

#Region "Save/Update"

    ''' <summary>
    ''' Save a single row to the database
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        'Add the row to the dataset if it is detached
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        'Save the row
        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Save an multiple rows to the database
    ''' </summary>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

        'Add each row to the dataset if it is detached
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        'Save the rows
        Common.Save(rows, theAdapter, transaction)

    End Sub

#End Region

#Region "AcceptChanges"

    ''' <summary>
    ''' Accepts changes to the specified transactionSettingsCommandActions row
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Accepts changes to the specified transactionSettingsCommandActions rows
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Accepts changes to all the transactionSettingsCommandActions rows from a specified transactionSettings
    ''' </summary>
    Friend Shared Sub AcceptChanges(ByVal transactionSettingsID As Guid)
        For Each row As DataRow In (From r In ds.Tables(tableName) Where If(r.RowState = DataRowState.Deleted, r.Item("TransactionSettings_ID", DataRowVersion.Original), r.Item("TransactionSettings_ID")).Equals(transactionSettingsID)).ToArray
            Common.AcceptChanges(row)
        Next
    End Sub

#End Region

#Region "Find"

    ''' <summary>
    ''' Finds a specific transactionSettingsCommandActions row from the in memory data
    ''' </summary>
    Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid) As DataRow
        ' Returns Nothing when no row has this pair of IDs.
        Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, commandActionID})
    End Function

    ''' <summary>
    ''' Finds all the transactionSettingsCommandActions for the specified transactionSettings
    ''' </summary>
    Public Shared Function Find(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' The query is deferred, so it reflects the table when the caller enumerates it.
        Return (From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso row.Item("TransactionSettings_ID") = transactionSettingsID)
    End Function

#End Region

#Region "Remove from memory"

    Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid)
        Dim row As DataRow = Find(transactionSettingsID, commandActionID)
        If row IsNot Nothing Then
            ' The row leaves memory only, with no delete recorded for the database.
            ds.Tables(tableName).Rows.Remove(row)
        End If
    End Sub

#End Region

#Region "Events"

    Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid)
    Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As Guid, ByVal commandActionID As Guid)

#End Region

End Class
End Namespace
