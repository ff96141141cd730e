' Keeps an in-memory link table of (TransactionSettings_ID, MapAction_ID) pairs, held in ds, in
' step with the TransactionSettingsMapActions database table. A shared constructor builds one data
' adapter and the table schema once, and every method then shares them. The adapter uses plain SQL
' for select and delete and stored procedures for insert and update. Populate reloads the pairs
' for one settings ID, removes local rows the database no longer has, merges in new ones and
' raises RowDeletedEvent or RowAddedEvent for each. Create, Add, Save and AcceptChanges then
' manage local rows and send them through the adapter inside a caller's transaction.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Namespace DAL

    Friend Class JoinTransactionSettingsMapActions

        ''' <summary>
        ''' This name keys both the schema fetch and every ds.Tables lookup, so it must match the
        ''' table name used in ds.
        ''' </summary>
        Protected Shared tableName As String = "TransactionSettingsMapActions"
        ''' <summary>
        ''' Populate checks its column count and retries FillSchema when the schema is still empty.
        ''' </summary>
        Private Shared table As System.Data.DataTable
        ''' <summary>
        ''' Shared by all callers; Populate changes its select parameter on each call, so that step
        ''' is done under SyncLock.
        ''' </summary>
        Protected Shared theAdapter As System.Data.Common.DbDataAdapter

        Shared Sub New()
            theAdapter = CreateDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter
            Dim adapter As System.Data.Common.DbDataAdapter
            adapter = GetNewDataAdapter()

            Dim selectCommand As System.Data.Common.DbCommand, insertCommand As System.Data.Common.DbCommand, updateCommand As System.Data.Common.DbCommand, deleteCommand As System.Data.Common.DbCommand
            selectCommand = GetNewCommand(90)
            insertCommand = GetNewCommand(90)
            updateCommand = GetNewCommand(90)
            deleteCommand = GetNewCommand(90)

            selectCommand.CommandText = "SELECT * FROM TransactionSettingsMapActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
            ' Only the select command gets a connection in this method; the other three commands
            ' are given none here.
            selectCommand.Connection = GetNewConnection()
            ' This parameter's Value is overwritten by Populate before each Fill.
            selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertTransactionSettingsMapActions"
            insertCommand.CommandType = System.Data.CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@MapAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateTransactionSettingsMapActions"
            updateCommand.CommandType = System.Data.CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@MapAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Both the current and the original key values are passed, so the procedure receives
            ' the old key alongside the new one when a key column was edited.
            updateCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_MapAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            ' Both keys are read from the Original version because a Deleted row has no Current
            ' version; matching both keys removes exactly one pair.
            deleteCommand.CommandText = "DELETE FROM TransactionSettingsMapActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND MapAction_ID = @Original_MapAction_ID"
            deleteCommand.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_MapAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "MapAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

        ''' <summary>
        ''' When keepChanges and wasModified are both true, no database read happens and only
        ''' MapAction.Populate runs. The method returns silently when the database is marked
        ''' unreachable or the schema can't be filled. A failed open logs the error and clears
        ''' CanConnect, so later calls return at once.
        ''' </summary>
        Public Shared Sub Populate(ByVal transactionSettingsID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
            If Not DbExtensions.DatabaseState.CanConnect Then
                Exit Sub
            End If

            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                Exit Sub
            End If

            If keepChanges And wasModified Then
            Else
                Dim dbTable As System.Data.DataTable
                ' Clone copies the structure, including the primary key, which lets Rows.Find work
                ' on dbTable below.
                dbTable = ds.Tables(tableName).Clone ' save the original values because a merge will set it's values.

                Dim additionalRows As IEnumerable(Of System.Data.DataRow)

                ' The lock covers setting the shared parameter, opening the connection and
                ' filling, so concurrent calls can't swap IDs mid-fill.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As System.Exception
                        ErrorManagement.LogError(ex.ToString)

                        DbExtensions.DatabaseState.CanConnect = False

                        Exit Sub
                    End Try

                    Try
                        theAdapter.Fill(dbTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' This query is deferred, so it is evaluated again at each use. Deleted rows are
                ' skipped because their Current values can't be read.
                additionalRows = (From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID))

                SyncLock ds.Tables(tableName)
                    ' ToArray takes a snapshot first, because rows are removed from the same table
                    ' inside the loop.
                    For Each row As System.Data.DataRow In additionalRows.ToArray
                        ' Example: local (S,A),(S,B) and database (S,A),(S,C). B is not found
                        ' here, so it is reported deleted and removed. C is then picked as new
                        ' below, and A stays as it is.
                        If dbTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("MapAction_ID")}) Is Nothing Then
                            RaiseEvent RowDeletedEvent(CType(row("TransactionSettings_ID"), System.Guid), CType(row("MapAction_ID"), System.Guid))
                            ' Remove discards the row outright rather than marking it Deleted, so
                            ' no delete reaches the database later.
                            ds.Tables(tableName).Rows.Remove(row)
                        End If
                    Next
                End SyncLock

                Dim newRows As List(Of System.Data.DataRow)

                SyncLock ds.Tables(tableName)
                    ' Only MapAction_ID is compared because additionalRows is already limited to
                    ' this settings ID. Re-evaluating it here no longer sees the rows removed
                    ' above.
                    newRows = New List(Of System.Data.DataRow)(From row As DataRow In dbTable.AsEnumerable() Where additionalRows.FirstOrDefault(Function(x) Equals(x("MapAction_ID"), row("MapAction_ID"))) Is Nothing Select row)
                End SyncLock

                For Each row As System.Data.DataRow In newRows
                    ' Events fire before the merge, so handlers run while the new rows are not yet
                    ' in ds.
                    RaiseEvent RowAddedEvent(CType(row("TransactionSettings_ID"), System.Guid), CType(row("MapAction_ID"), System.Guid))
                Next

                SyncLock ds.Tables(tableName)
                    ' MissingSchemaAction.Ignore drops any fetched column that the ds table lacks.
                    ds.Merge(newRows.ToArray, preserveChanges:=keepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
                End SyncLock
            End If

            ' Runs whether or not the database read above was skipped.
            MapAction.Populate(transactionSettingsID, False, Nothing)
        End Sub

        ''' <summary>
        ''' Returns a Detached row; it reaches the table only through Add or Save.
        ''' </summary>
        Public Shared Function Create(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid) As System.Data.DataRow
            Dim row As System.Data.DataRow
            row = ds.Tables(tableName).NewRow

            row("TransactionSettings_ID") = transactionSettingsID
            row("MapAction_ID") = mapActionID

            Return row
        End Function

        Public Shared Sub Add(ByVal row As System.Data.DataRow)
            Dim hasBeenAdded As Boolean

            ' Only Detached rows are added. A row whose key pair is already present is ignored
            ' silently rather than raising a constraint error.
            hasBeenAdded = row.RowState = DataRowState.Detached

            If hasBeenAdded And Not ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("MapAction_ID")}) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub

        Public Shared Sub Delete(ByVal row As System.Data.DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)
            ' A detached row with no Original version is treated as new and attached so the
            ' adapter sees it as Added. A detached row that has an Original version is not
            ' re-added.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If

            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)
            For Each row As System.Data.DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                    ds.Tables(tableName).Rows.Add(row)
                End If
            Next

            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As System.Data.DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As System.Data.DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Deleted rows are matched on their Original value because they have no Current one.
        ''' ToArray snapshots the rows because accepting a deletion removes that row from the table.
        ''' </summary>
        Friend Shared Sub AcceptChanges(ByVal transactionSettingsID As System.Guid)
            For Each row In (From row1 As DataRow In ds.Tables(tableName) Where row1("TransactionSettings_ID", If(row1.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
                Common.AcceptChanges(row)
            Next
        End Sub

        Public Shared Function Find(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As System.Guid) As System.Data.DataRow
            Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, mapActionID})
        End Function

        Public Shared Function Find(ByVal transactionSettingsID As System.Guid) As IEnumerable(Of System.Data.DataRow)
            ' Deferred query: it is evaluated against the table's contents each time it is
            ' enumerated.
            Return From row As DataRow In ds.Tables(tableName).AsEnumerable() Where CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
        End Function

        ''' <summary>
        ''' Removes the pair from memory only, without marking it deleted, so nothing is sent to the
        ''' database.
        ''' </summary>
        Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal mapActionID As Guid)
            Dim row As DataRow
            row = Find(transactionSettingsID, mapActionID)

            If Not row Is Nothing Then
                ds.Tables(tableName).Rows.Remove(row)
            End If
        End Sub

        ''' <summary>
        ''' Raised from Populate with the pair's two IDs for each row it adds to or drops from
        ''' memory.
        ''' </summary>
        Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As Guid)
        Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As System.Guid, ByVal mapActionID As Guid)

    End Class

End Namespace
