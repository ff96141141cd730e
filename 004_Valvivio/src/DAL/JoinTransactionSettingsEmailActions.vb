' Keeps an in-memory join table that links transaction settings to email actions inside the shared
' dataset ds, and writes its changes to the database through one shared data adapter. Populate
' loads the links for one settings ID into a scratch copy and reconciles the shared table against
' it. Rows missing from the database are removed with RowDeletedEvent, new ones are merged with
' RowAddedEvent, and EmailAction.Populate runs last. Create, Add and Save prepare rows for the
' shared table and pass them to Common for writing, while AcceptChanges and RemoveRowFromMemory
' work in memory only.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinTransactionSettingsEmailActions
#Region "Vars"
    Protected Shared tableName As String = "TransactionSettingsEmailActions"
    Private Shared table As DataTable
    ''' <summary>
    ''' Built once when the type initializes and shared by every caller, which is why Populate locks
    ''' its select command around setting the parameter and filling.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
#End Region

    Shared Sub New()
        ' The schema is read here, and Populate retries it if this left the table without columns.
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

#Region "Methods"
    ''' <summary>
    ''' Update and delete bind their key parameters to the Original row version, so they match the
    ''' row as it was loaded even if a key column was edited since. Only the select command gets a
    ''' connection here.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCmd As DbCommand = Common.GetNewCommand(90)
        Dim insertCmd As DbCommand = Common.GetNewCommand(90)
        Dim updateCmd As DbCommand = Common.GetNewCommand(90)
        Dim deleteCmd As DbCommand = Common.GetNewCommand(90)

        selectCmd.CommandText = "SELECT * FROM TransactionSettingsEmailActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
        selectCmd.Connection = Common.GetNewConnection
        selectCmd.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCmd

        insertCmd.CommandText = "InsertTransactionSettingsEmailActions"
        insertCmd.CommandType = CommandType.StoredProcedure
        insertCmd.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(Common.CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCmd

        updateCmd.CommandText = "UpdateTransactionSettingsEmailActions"
        updateCmd.CommandType = CommandType.StoredProcedure
        updateCmd.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(Common.CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(Common.CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = updateCmd

        deleteCmd.CommandText = "DELETE FROM TransactionSettingsEmailActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND EmailAction_ID = @Original_EmailAction_ID"
        deleteCmd.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCmd.Parameters.Add(Common.CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = deleteCmd

        Return da
    End Function
    ''' <summary>
    ''' The reload is skipped only when keepChanges and wasModified are both True. With keepChanges
    ''' True and wasModified False it still reloads, and the merge then keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, _
                               Optional ByVal keepChanges As Boolean = False, _
                               Optional ByVal wasModified As Boolean = False)

        ' When the database is already known to be unreachable, nothing runs, not even
        ' EmailAction.Populate.
        If DatabaseState.CanConnect = False Then Exit Sub

        ' No columns means the schema read in the shared constructor failed, so it is tried again
        ' before any fill.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then
                Exit Sub
            End If
        End If

        If Not (keepChanges And wasModified) Then

            ' The clone copies the schema, including the primary key that t.Rows.Find needs below,
            ' but none of the rows.
            Dim t As DataTable = ds.Tables(tableName).Clone

            With theAdapter
                SyncLock .SelectCommand
                    .SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                    Try
                        ' An open failure flags the database as unreachable, so later Populate
                        ' calls return at their first check.
                        .SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    Try
                        .Fill(t)
                    Finally
                        .SelectCommand.Connection.Close()
                    End Try
                End SyncLock
            End With

            'Should I delete any rows?
            Dim fetchedAllRows = From row As DataRow In ds.Tables(tableName) _
                                 Where row.RowState <> DataRowState.Deleted _
                                 AndAlso Object.Equals(row("TransactionSettings_ID"), transactionSettingsID) _
                                 Select row

            ' ToArray takes a snapshot because rows are removed from the same table inside the
            ' loop. Rows.Remove drops a row outright instead of marking it Deleted, so no database
            ' delete follows.
            For Each row As DataRow In fetchedAllRows.ToArray
                ' A local row stays only if the fresh result holds the same pair of settings ID
                ' and email action ID.
                If t.Rows.Find(New Object() {row("TransactionSettings_ID"), row("EmailAction_ID")}) Is Nothing Then
                    RaiseEvent RowDeletedEvent(row("TransactionSettings_ID"), row("EmailAction_ID"))
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            'Should I add any rows?
            Dim rowsToAdd As New List(Of DataRow)(From row As DataRow In t.Rows _
                             Where fetchedAllRows.FirstOrDefault(Function(x) Object.Equals(x("EmailAction_ID"), row("EmailAction_ID"))) Is Nothing _
                             Select row)

            ' fetchedAllRows is lazy and is evaluated again after the removals, so a fetched row
            ' counts as new when no remaining non-deleted local row for this settings ID has its
            ' EmailAction_ID. The events fire before the merge, so handlers still see the shared
            ' table without the new rows.
            For Each row As DataRow In rowsToAdd
                RaiseEvent RowAddedEvent(row("TransactionSettings_ID"), row("EmailAction_ID"))
            Next

            SyncLock ds.Tables(tableName)
                ' keepChanges is passed as preserveChanges, and columns unknown to the shared
                ' table are ignored rather than added.
                ds.Merge(rowsToAdd.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If

        EmailAction.Populate(transactionSettingsID, False, Nothing)

    End Sub
    ''' <summary>
    ''' The row comes back detached, and it reaches the table only through Add or Save.
    ''' </summary>
    Public Shared Function Create(ByVal transactionSettingsID As Guid, ByVal emailActionID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("TransactionSettings_ID") = transactionSettingsID
        row("EmailAction_ID") = emailActionID
        Return row
    End Function
    ''' <summary>
    ''' A duplicate key pair or an already attached row is ignored without an error. Both conditions
    ''' are evaluated, because And does not short-circuit.
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        Dim isDetached As Boolean = row.RowState = DataRowState.Detached

        If isDetached And Not ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("EmailAction_ID")}) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub
    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)

    End Sub
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' A fresh detached row, such as one from Create, is attached first so that it is in Added
        ' state when Common.Save passes it to the adapter.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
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
    Friend Shared Sub AcceptChanges(transactionSettingsID As Guid)
        ' Deleted rows have no Current version, so the settings ID is read from Original. That
        ' lets pending deletes for this ID be accepted too.
        For Each row As DataRow In (From thisRow As DataRow In ds.Tables(tableName)
                                    Where thisRow("TransactionSettings_ID", If(thisRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
            Common.AcceptChanges(row)
        Next
    End Sub
    Public Shared Function Find(ByVal transactionSettingsID As Guid, ByVal emailActionID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, emailActionID})
    End Function
    ''' <summary>
    ''' The result is lazy and reflects the table whenever it is enumerated. Deleted rows are
    ''' excluded because reading their Current values throws.
    ''' </summary>
    Public Shared Function Find(ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        Return From row As DataRow In ds.Tables(tableName).Rows _
                                Where row.RowState <> DataRowState.Deleted AndAlso row("TransactionSettings_ID") = transactionSettingsID
    End Function
    ''' <summary>
    ''' This only drops the row from memory: no event is raised and nothing is written to the
    ''' database.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(ByVal transactionSettingsID As Guid, ByVal emailActionID As Guid)
        Dim row As DataRow = JoinTransactionSettingsEmailActions.Find(transactionSettingsID, emailActionID)
        If row IsNot Nothing Then ds.Tables(tableName).Rows.Remove(row)
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Populate is the only code shown that raises these, once per link it adds or removes while
    ''' reconciling.
    ''' </summary>
    Friend Shared Event RowAddedEvent(ByVal transactionSettingsID As Guid, ByVal emailActionID As Guid)
    Friend Shared Event RowDeletedEvent(ByVal transactionSettingsID As Guid, ByVal emailActionID As Guid)
#End Region


End Class
End Namespace
