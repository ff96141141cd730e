' Keeps the report filter rows of the shared dataset `ds` in step with the database and saves them
' back. Populate reads one report's rows into an empty copy of the table. It drops in-memory rows
' the database no longer holds and merges in rows whose RowVersion is higher than any held in
' memory. It raises ReportFilterAdded and ReportFilterRemoved on the way. GetReportFilters runs
' Populate before each query, so reads cost a database round trip. One shared adapter, guarded by
' a lock on its select command, serves every load and save.
Imports Valvivio.TimestampOperators
Imports System.Data.Common

Namespace DAL
	Friend Class TransactionReportFilter
		Private Shared tableName As String = "TransactionReportFilter"
		''' <summary>
		''' Holds the schema loaded in the shared constructor; Populate and GetReportFilters treat
		''' zero columns as a schema that failed to load.
		''' </summary>
		Private Shared table As Data.DataTable

		Public Shared Event ReportFilterAdded(ByVal row As DataRow)
        Public Shared Event ReportFilterRemoved(ByVal ID As Guid, ByVal Report_ID As Guid)

        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Built once and shared by every caller, so the select command's parameter value is
        ''' per-call state; Populate locks the command while it sets and uses it.
        ''' </summary>
        Shared theAdapter As DbDataAdapter = CreateReportFilterDataAdapter()

        ''' <summary>
        ''' Insert and update run stored procedures, while select and delete are plain SQL; every
        ''' command gets a 90 timeout.
        ''' </summary>
        Private Shared Function CreateReportFilterDataAdapter() As DbDataAdapter
            Dim a As DbDataAdapter = Common.GetNewDataAdapter

            ' adapter

            Dim sel = Common.GetNewCommand(90)
            Dim ins = Common.GetNewCommand(90)
            Dim upd = Common.GetNewCommand(90)
            Dim del = Common.GetNewCommand(90)

            ' sel
            sel.CommandText = "SELECT * FROM TransactionReportFilter WHERE TransactionReport_ID = @TransactionReport_ID"
            sel.Connection = Common.GetNewConnection
            ' The value is set in Populate before each Fill.
            sel.Parameters.Add(CreateParameter("@TransactionReport_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            a.SelectCommand = sel
            ' ins
            ins.CommandText = "InsertTransactionReportFilter"
            ins.CommandType = CommandType.StoredProcedure
            ins.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@TransactionReport_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@FilterType", Enums.DbDataType.Int, 4, "FilterType", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Filter_ID and TransactionType are the only insert parameters passed True here;
            ' GetReportFilters treats a DBNull Filter_ID as a transaction filter.
            ins.Parameters.Add(CreateParameter("@Filter_ID", Enums.DbDataType.UniqueIdentifier, 16, "Filter_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@TransactionType", Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, True, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            ins.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            a.InsertCommand = ins
            ' upd
            upd.CommandText = "UpdateTransactionReportFilter"
            upd.CommandType = CommandType.StoredProcedure
            upd.Parameters.Add(CreateParameter("@TransactionReport_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@FilterType", Enums.DbDataType.Int, 4, "FilterType", DataRowVersion.Current, False, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@Filter_ID", Enums.DbDataType.UniqueIdentifier, 16, "Filter_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@TransactionType", Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, True, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            upd.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The row is matched on its ID as last accepted, so the update still finds it after ID
            ' is changed in memory.
            upd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            a.UpdateCommand = upd

            ' A deleted row has no Current version, so the ID is read from the Original version.
            del.CommandText = "DELETE FROM TransactionReportFilter WHERE ID = @Original_ID"
            del.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            a.DeleteCommand = del

            Return a
        End Function

        ''' <summary>
        ''' With keepChanges False, merged database rows replace local values; with True, local
        ''' edits to modified rows survive the merge.
        ''' </summary>
        Friend Shared Sub Populate(ByVal reportID As Guid, Optional ByVal keepChanges As Boolean = False)
            ' Both exits return silently and leave the in-memory table untouched.
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' The clone has the table's columns and key but no rows, so Rows.Find below looks up
            ' by ID among the database rows only.
            Dim dbTable As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@TransactionReport_ID").Value = reportID

                If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
                Try
                    theAdapter.Fill(dbTable)
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' On a failed fill nothing in memory is removed or merged; the Finally still
                    ' closes the connection.
                    Exit Sub
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            Dim maxRowVersion As Long

            ' The query is lazy and runs again each time it is read, so the uses after the removal
            ' loop no longer see removed rows.
            Dim inMemoryRows As IEnumerable(Of DataRow) = _
                From inMemoryRow As DataRow In ds.Tables(tableName) _
                Where (Not inMemoryRow.RowState = DataRowState.Deleted AndAlso Object.Equals(inMemoryRow("TransactionReport_ID"), reportID))

            ' ToArray takes a snapshot because rows are removed from the same table the query
            ' reads.
            For Each row In inMemoryRows.ToArray
                ' Added rows are kept because they exist only in memory. Rows.Remove drops a row
                ' outright rather than marking it Deleted, so no delete is later sent for it.
                If dbTable.Rows.Find(row("ID")) Is Nothing And (row.RowState <> DataRowState.Added) Then
                    RaiseEvent ReportFilterRemoved(row("ID"), row("TransactionReport_ID"))
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next
            ' The highest RowVersion left in memory is the cut-off for which database rows count
            ' as new or changed.
            maxRowVersion = GetMaxRowVersion(inMemoryRows)

            ' If rows in memory reach RowVersion 500, a database row at 520 is merged and one at
            ' 480 is skipped as already known.
            Dim newOrModifiedRows As New List(Of DataRow)(From r As DataRow In dbTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
            Dim unchangedRows As New List(Of DataRow)    ' rows to merge without changing their RowState

            For Each row As DataRow In newOrModifiedRows.ToArray
                ' Raise the ReportFilterAdded even if the record is new (doesn't exists in memory) OR
                ' if it was previously deleted and restored (it exists in memory but its state is Deleted.
                ' Note: a row with state = Added hasn't been commited to the Databaese yet.

                Dim rowID As Object = row.Item("ID")
                Dim existentRowInMemory As DataRow = inMemoryRows.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), rowID))

                ' The added event fires only for rows of the requested report that have no live
                ' counterpart in memory.
                If (existentRowInMemory Is Nothing And CType(row.Item("TransactionReport_ID"), Guid) = reportID) Then
                    RaiseEvent ReportFilterAdded(row)
                Else
                    ' Rows unchanged in memory are merged without preserving changes, so database
                    ' values overwrite them and they stay Unchanged.
                    If keepChanges AndAlso existentRowInMemory.RowState = DataRowState.Unchanged Then
                        unchangedRows.Add(row)
                        newOrModifiedRows.Remove(row)
                    End If
                End If
            Next

            ' Both merges run under one lock on the table, which the removal loop also locks.
            SyncLock ds.Tables(tableName)
                If unchangedRows.Count > 0 Then
                    ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
                End If
                If newOrModifiedRows.Count > 0 Then
                    ds.Merge(newOrModifiedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End Sub

        Public Shared Function GetReportFilters(ByVal reportID As Guid, ByVal filterType As Enums.ReportFilterType) As IEnumerable(Of Valvivio.TransactionReportFilter)
            If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.TransactionReportFilter)

            ' Runs on every call with keepChanges False, so a merged database row replaces local
            ' edits to the same row before the query runs.
            Populate(reportID)

            ' An empty schema means the fill never ran, so no rows can be read.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.TransactionReportFilter)()
            Select Case filterType
                Case Valvivio.Enums.ReportFilterType.Site, Valvivio.Enums.ReportFilterType.Person, Valvivio.Enums.ReportFilterType.TimeZone, _
                Valvivio.Enums.ReportFilterType.Credential, Valvivio.Enums.ReportFilterType.CommonOptionalField
                    ' These five types are matched on their exact FilterType value.
                    Return From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso object.Equals(row.Item("TransactionReport_ID"), reportID)  AndAlso row.Item("FilterType") = filterType Select New Valvivio.TransactionReportFilter(row)
                Case Valvivio.Enums.ReportFilterType.Transaction
                    ' Transaction filters are picked by a null Filter_ID alone, whatever their
                    ' FilterType.
                    Return From row In ds.Tables(tableName)
                           Where row.RowState <> DataRowState.Deleted AndAlso object.Equals(row.Item("TransactionReport_ID"), reportID) AndAlso IsDBNull(row.Item("Filter_ID"))
                           Select New Valvivio.TransactionReportFilter(row)
                Case Else
                    ' Accepts FilterType 3 through 11, 15 and 17; for example 2 and 12 are left
                    ' out, while 3 and 15 are taken.
                    Return From row In ds.Tables(tableName)
                           Where row.RowState <> DataRowState.Deleted AndAlso object.Equals(row.Item("TransactionReport_ID"), reportID) AndAlso row.Item("FilterType") > 2 AndAlso _
                           ((row.Item("FilterType") < 12) Or row.Item("FilterType") = 15 _
                           Or row.Item("FilterType") = 17)
                           Select New Valvivio.TransactionReportFilter(row)
            End Select
        End Function

        Public Shared Function Create() As DataRow
            ' The new row is not yet in the table; Add puts it there.
            Return Common.CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Marks this report's live rows Deleted in memory, then deletes them in the database
        ''' inside the caller's transaction. The in-memory rows stay Deleted until their changes are
        ''' accepted or rejected.
        ''' </summary>
        Public Shared Sub Delete(ByVal reportID As Guid, ByVal transaction As DbTransaction)
            Dim rows = From row In ds.Tables(tableName).Rows.Cast(Of Object).Select(Function(r) CType(r, DataRow)) Where row.RowState <> DataRowState.Deleted AndAlso row.Item("TransactionReport_ID") = reportID
            For Each row In rows.ToArray
                row.Delete()
            Next
            ' The command uses the transaction's connection, so it commits or rolls back with the
            ' caller's other work.
            Dim cmd As DbCommand = GetNewCommand("DELETE FROM TransactionReportFilter WHERE TransactionReport_ID = @ID", transaction.Connection, 90)
            Try
                cmd.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, reportID))
                cmd.Transaction = transaction
                cmd.ExecuteNonQuery()
            Finally
                ' Disposed whether or not the delete succeeds; the transaction and connection
                ' belong to the caller.
                cmd.Dispose()
            End Try
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' Writes the row through the shared adapter inside the caller's transaction.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub RejectChanges(ByVal ID As Guid)
            ' Looks up by primary key; an ID with no row in memory is ignored.
            Dim r As DataRow = ds.Tables(tableName).Rows.Find(ID)
            If r IsNot Nothing Then r.RejectChanges()
        End Sub

    End Class
End Namespace
