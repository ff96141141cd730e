' Keeps an in-memory link table between transaction settings IDs and video action IDs in step with
' the database, through one shared data adapter. Its select command loads the links for one
' settings ID, and its insert, update and delete commands write changed rows back. Populate fills
' a scratch copy of the table, removes cached links that the database no longer returns, and
' merges in only the new ones, raising RowDeletedEvent or RowAddedEvent for each. The other
' methods create, attach, save, accept and look up rows in the same ds table by the two-ID key.
' The static constructor builds the table's schema before any member runs.
Imports System.Data.Common

Namespace DAL
Friend Class JoinTransactionSettingsVideoActions

    Protected Shared tableName As String = "TransactionSettingsVideoActions"
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter is built when the type loads and is shared by every caller, so Populate locks
    ''' its select command while it sets the parameter and fills.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As Guid, ByVal videoActionID As Guid)
    Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As Guid, ByVal videoActionID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Every command gets the same argument of 90, and only the select command gets a connection
    ''' here.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim da As DbDataAdapter = GetNewDataAdapter()

        Dim cmdSelect As DbCommand = GetNewCommand(90)
        Dim cmdInsert As DbCommand = GetNewCommand(90)
        Dim cmdUpdate As DbCommand = GetNewCommand(90)
        Dim cmdDelete As DbCommand = GetNewCommand(90)

        ' this select
        cmdSelect.CommandText = "SELECT * FROM TransactionSettingsVideoActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
        cmdSelect.Connection = GetNewConnection()
        cmdSelect.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = cmdSelect

        cmdInsert.CommandText = "InsertTransactionSettingsVideoActions"
        cmdInsert.CommandType = CommandType.StoredProcedure
        cmdInsert.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        cmdInsert.Parameters.Add(CreateParameter("@VideoAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = cmdInsert

        cmdUpdate.CommandText = "UpdateTransactionSettingsVideoActions"
        cmdUpdate.CommandType = CommandType.StoredProcedure
        cmdUpdate.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        cmdUpdate.Parameters.Add(CreateParameter("@VideoAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Passing both the current and the original key lets the update procedure find the stored
        ' row by its old key even after the key columns were edited.
        cmdUpdate.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        cmdUpdate.Parameters.Add(CreateParameter("@Original_VideoAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = cmdUpdate

        ' Deleted rows keep only their original values, which is why the delete parameters read
        ' DataRowVersion.Original.
        cmdDelete.CommandText = "DELETE FROM TransactionSettingsVideoActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND VideoAction_ID = @Original_VideoAction_ID"
        cmdDelete.Parameters.Add(CreateParameter("@Original_TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        cmdDelete.Parameters.Add(CreateParameter("@Original_VideoAction_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = cmdDelete

        Return da

    End Function

    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        ' While the database is marked unreachable, the cache is left exactly as it is.
        If DatabaseState.CanConnect = False Then Exit Sub

        ' The schema is filled here if the constructor could not load it.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' When the caller keeps changes and the data was modified, the reload is skipped so local
        ' edits are not overwritten.
        If keepChanges And wasModified Then
            Exit Sub
        End If

        ' Clone copies the schema and primary key but no rows, so the fill does not touch ds until
        ' the merge.
        Dim innerTable As DataTable = ds.Tables(tableName).Clone

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                ' After a failed open, later Populate calls exit at the first check until
                ' CanConnect is set back to True.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(innerTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' since populate can be called more than once
        ' we need to remove all removed rows from the dataset before we merge.
        ' otherwise we hit a constraint error
        Dim arows = From row As DataRow In ds.Tables(tableName) _
                    Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID)

        ' Removing rows from the table while the query is still being enumerated would fail, so
        ' the matches are copied into an array first.
        Dim hfset As DataRow() = arows.ToArray
        For i As Integer = 0 To hfset.Length - 1
            Dim hf As DataRow = hfset(i)
            ' Find works on innerTable because Clone kept the two-column primary key.
            If innerTable.Rows.Find( _
                New Object() {hf("TransactionSettings_ID"), hf("VideoAction_ID")}) _
                Is Nothing Then
                ' The event is raised before the removal, so handlers can still read the row's
                ' values.
                RaiseEvent RowDeletedEvent(hf("TransactionSettings_ID"), hf("VideoAction_ID"))
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(hf)
                End SyncLock
            End If
        Next

        ' arows is evaluated again here, so links removed above are not counted. Example: the
        ' cache holds A and B and the database returns B and C; A was removed, only C lands in
        ' tosave, and B stays untouched.
        Dim tosave As New List(Of DataRow)(From row As DataRow In innerTable.Rows() _
                                           Where (From x As DataRow In arows _
                                                  Where Equals(x("VideoAction_ID"), row("VideoAction_ID"))).FirstOrDefault Is Nothing)

        For Each row In tosave
            RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("VideoAction_ID"))
        Next

        SyncLock ds.Tables(tableName)
            ' MissingSchemaAction.Ignore drops any column in the loaded rows that the ds table
            ' lacks.
            ds.Merge(tosave.ToArray, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        VideoAction.Populate(transactionSettingsID, False, Nothing)

    End Sub

    ''' <summary>
    ''' The row is returned detached; it joins the table only through Add or Save.
    ''' </summary>
    Public Shared Function Create(ByVal transactionSettingsID As Guid, ByVal videoActionID As Guid) As DataRow

        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("TransactionSettings_ID") = transactionSettingsID
        row("VideoAction_ID") = videoActionID

        Return row

    End Function

    Public Shared Sub Add(ByVal row As DataRow)

        Dim NeedAdd As Boolean = row.RowState = DataRowState.Detached
        ' A row that is already attached, or whose key pair is already in the table, is skipped
        ' with no error.
        If NeedAdd And Not ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("VideoAction_ID")}) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)

        DeleteRow(row)

    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        ' Only a brand-new detached row (with no original version) is attached, so the adapter
        ' sees it as Added and runs the insert procedure.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    Friend Shared Sub AcceptChanges(ByVal transactionSettingsID As Guid)

        ' A deleted row has no current version, so its settings ID is read from the original one.
        ' ToArray is needed because accepting a deleted row removes it from the table.
        For Each row In (From r As DataRow In ds.Tables(tableName) Where r("TransactionSettings_ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
            AcceptChanges(row)
        Next

    End Sub

    Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal videoActionID As Guid) As DataRow

        Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, videoActionID})

    End Function

    Public Shared Function Find(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)

        ' The query is lazy and runs against the table when the result is enumerated.
        Return From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso row("TransactionSettings_ID") = transactionSettingsID

    End Function

    ''' <summary>
    ''' The row is taken out of memory without being marked deleted, so no delete reaches the
    ''' database on a later save.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal videoActionID As Guid)

        Dim row As DataRow = JoinTransactionSettingsVideoActions.Find(transactionSettingsID, videoActionID)
        If row IsNot Nothing Then
            ds.Tables(tableName).Rows.Remove(row)
        End If

    End Sub

End Class
End Namespace
