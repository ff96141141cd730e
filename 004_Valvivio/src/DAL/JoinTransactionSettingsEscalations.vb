' Keeps the in-memory link table between transaction settings and escalations in step with the
' database and turns those links into Escalation objects. One shared adapter is built once: an
' inline SELECT filtered by settings ID, plus stored procedures for insert, update and delete.
' Populate fetches the server rows for one settings ID and merges in those not yet held locally.
' GetTransactionSettingsEscalations then joins the merged rows to the Escalation table. Create,
' Add, Save and AcceptChanges handle a row's life from a detached new row through to the server.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

    Friend Class JoinTransactionSettingsEscalations

        Protected Shared tableName As String = "TransactionSettingsEscalations"
        Private Shared table As DataTable

        ''' <summary>
        ''' Built once when the type initializes and shared by every caller, so its SELECT parameter
        ''' is reused between calls and must be set under a lock.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim dataAdapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim strSQL As DbCommand

            'Build the Select command.
            Dim selectCmd As DbCommand = Common.GetNewCommand(90)
            ' The same variable is pointed at each new command in turn; each command is handed to
            ' the adapter before the variable moves on.
            strSQL = selectCmd
            strSQL.CommandText = "SELECT * FROM TransactionSettingsEscalations WHERE TransactionSettings_ID = @TransactionSettings_ID"
            ' Only the SELECT gets its own connection here, because Populate opens and closes it
            ' around Fill.
            strSQL.Connection = Common.GetNewConnection()
            strSQL.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            dataAdapter.SelectCommand = strSQL

            'Build the Insert command.
            Dim insertCmd As DbCommand = Common.GetNewCommand(90)
            strSQL = insertCmd
            strSQL.CommandText = "InsertTransactionSettingsEscalations"
            strSQL.CommandType = CommandType.StoredProcedure
            strSQL.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            strSQL.Parameters.Add(Common.CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.InsertCommand = strSQL

            'Build the Update command.
            Dim updateCmd As DbCommand = Common.GetNewCommand(90)
            strSQL = updateCmd
            strSQL.CommandText = "UpdateTransactionSettingsEscalations"
            strSQL.CommandType = CommandType.StoredProcedure

            strSQL.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            strSQL.Parameters.Add(Common.CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))


            ' These bind to the Original version, so the procedure can find the stored row by its
            ' old key even if the key columns were edited. For example, changing Escalation_ID
            ' from A to B sends @Escalation_ID = B and @Original_Escalation_ID = A.
            strSQL.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            strSQL.Parameters.Add(Common.CreateParameter("@Original_Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))


            dataAdapter.UpdateCommand = strSQL

            'Build the Delete command.
            Dim deleteCmd As DbCommand = Common.GetNewCommand(90)
            strSQL = deleteCmd

            strSQL.CommandText = "sp_deleteEscalation"

            strSQL.CommandType = CommandType.StoredProcedure
            ' A deleted row has no Current version, so the delete parameters must read the
            ' Original values.
            strSQL.Parameters.Add(Common.CreateParameter("@transactionSettingsID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            strSQL.Parameters.Add(Common.CreateParameter("@escalationID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.DeleteCommand = strSQL

            Return dataAdapter
        End Function

        Shared Sub New()
            ' The schema load can leave the table with no columns; Populate checks for this and
            ' tries again.
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Refreshes the local rows for one settings ID from the server. It does nothing while the
        ''' database is marked unreachable or when keepChanges and wasModified are both set.
        ''' </summary>
        Public Shared Sub Populate(transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

            'Re-written there should now be a check to see if records have been deleted on the other connections

            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

            'If schema is not loaded then load it....
            If table.Columns.Count = 0 Then
                If Not Common.FillSchema(table) Then Exit Sub
            End If

            If keepChanges And wasModified Then Exit Sub


            'record the id's that are being deleted.
            Dim serverTable As DataTable = Common.ds.Tables(tableName).Clone
            Dim connectionError As Exception
            ' The lock makes setting the parameter, opening the connection and filling one step,
            ' so two callers cannot swap each other's settings ID.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    connectionError = ex
                    ErrorManagement.LogError(connectionError.ToString)
                    ' A failed open marks the database unreachable, so later Populate and Get
                    ' calls return early until the flag is set back elsewhere.
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(serverTable)
                Finally
                    ' Closes the connection even if Fill throws; the exception still goes up to
                    ' the caller.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Local rows for this settings ID that are not marked deleted. The query is deferred,
            ' so it runs again each time it is enumerated.
            Dim deletedRows As IEnumerable(Of DataRow) = From row As DataRow In Common.ds.Tables(tableName).Rows
                                                         Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("TransactionSettings_ID"), transactionSettingsID)
                                                         Select row

            For Each row As DataRow In deletedRows.ToArray
                If serverTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("Escalation_ID")}) Is Nothing Then
                End If

            Next

            ' Keeps only server rows with no local row of the same key pair. Rows that already
            ' exist locally are left alone, so local edits to them survive.
            Dim insertedRows As New List(Of DataRow)(From row As DataRow In serverTable.Rows
                                                     Where deletedRows.FirstOrDefault(Function(x) Equals(x("TransactionSettings_ID"), row("TransactionSettings_ID")) And Equals(x("Escalation_ID"), row("Escalation_ID"))) Is Nothing
                                                     Select row)
            SyncLock Common.ds.Tables(tableName)
                ' keepChanges is passed as preserveChanges, and columns the local table lacks are
                ' ignored. The lock matches other code that locks on this table.
                Common.ds.Merge(insertedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub


        ''' <summary>
        ''' The join is deferred, so it reads the local tables when it is enumerated, not when this
        ''' returns. A failed Populate still lets the join run over whatever is already held in
        ''' memory.
        ''' </summary>
        Public Shared Function GetTransactionSettingsEscalations(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As IEnumerable(Of Global.Valvivio.Escalation)

            'Attempt retrieval from server.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return Enumerable.Empty(Of Global.Valvivio.Escalation)
            End If

            Populate(transactionSettings.ID)
            Escalation.Populate(transactionSettings.ID, False, Nothing)
            ' An empty schema on either table would make the column lookups below fail, so an
            ' empty sequence is returned instead.
            If table.Columns.Count = 0 OrElse Common.ds.Tables("Escalation").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.Escalation)
            Return From escalationRow In Common.ds.Tables("Escalation")
                   Join tseRow In Common.ds.Tables(tableName).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted)
                   On escalationRow("ID") Equals tseRow("Escalation_ID")
                   Where Equals(tseRow("TransactionSettings_ID"), transactionSettings.ID)
                   Select New Global.Valvivio.Escalation(escalationRow, transactionSettings)

        End Function

        Public Shared Function Create(transactionSettingsID As Guid, escalationID As Guid) As DataRow
            ' The new row is detached; it joins the table only through Add or Save.
            Dim row As DataRow = Common.ds.Tables(tableName).NewRow
            row.Item("TransactionSettings_ID") = transactionSettingsID
            row.Item("Escalation_ID") = escalationID
            Return row
        End Function

        Public Shared Sub Add(row As DataRow)
            ' Rows that are already attached, or whose key pair is already in the table, are
            ' silently skipped. This stops duplicate-key errors.
            Dim isAdded As Boolean = row.RowState = DataRowState.Detached And Not Common.ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("Escalation_ID")})
            If isAdded Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub

        Public Shared Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            ' Only a brand-new detached row, one with no Original version, is attached before
            ' saving, so the adapter sees it as an insert.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then Common.ds.Tables(tableName).Rows.Add(row)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then Common.ds.Tables(tableName).Rows.Add(row)
            Next
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub

        Public Shared Function Find(transactionSettingsID As Guid, escalationID As Guid) As DataRow
            ' Key values must follow the primary key order, settings ID then escalation ID; the
            ' result is Nothing when no row matches.
            Return Common.ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, escalationID})
        End Function

        Public Shared Function Find(transactionSettingsID As Guid) As IEnumerable(Of DataRow)
            ' Deleted rows are skipped, since reading their Current values would throw.
            Return From row As DataRow In Common.ds.Tables(tableName).Rows
                   Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
        End Function

        Public Shared Sub RemoveRowFromMemory(transactionSettingsID As Guid, escalationID As Guid)
            Dim row As DataRow = Find(transactionSettingsID, escalationID)
            ' Remove takes the row out without marking it deleted, so no delete is ever sent to
            ' the server for it.
            If row IsNot Nothing Then Common.ds.Tables(tableName).Rows.Remove(row)
        End Sub

        Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, escalationID As Guid)

        Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, escalationID As Guid)

    End Class


End Namespace
