' Keeps a cached table of per-panel time zone status rows in step with the database and exposes
' those rows to the rest of the program. The shared constructor builds one adapter and hooks the
' cached table's change events. The adapter's select reads the statuses of a panel's non-deleted
' time zones, and its insert, update and delete commands write single rows back. Populate must run
' before the cache is read: it fills a schema clone from the database, drops cached rows the
' database no longer returns, and merges in new or changed ones. GetStatus wraps the cached rows,
' and Create, Add, Delete and Save let callers edit and persist a row keyed by Panel_ID then
' TimeZone_ID.
Imports EPLEXTools
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Namespace DAL
    Friend Class TimeZoneStatus

#Region "Declarations"

        ''' <summary>
        ''' One adapter serves every panel; its select parameter is overwritten on each Populate
        ''' call, so all use of it goes through the SyncLock on its SelectCommand.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "TimeZoneStatus"
        Private Shared table As DataTable
#End Region

#Region "Events"
        ''' <summary>
        ''' Raised only from Row_Changed, so subscribers hear about rows that enter or leave the
        ''' cached table, not about rows still detached.
        ''' </summary>
        Friend Shared Event TimeZoneStatusAdded(ByVal row As DataRow)
        Friend Shared Event TimeZoneStatusRemoved(ByVal row As DataRow)
#End Region

#Region "Shared Constructor"

        ''' <summary>
        ''' The adapter is built before the table, and both exist before any shared method runs,
        ''' because Populate and Save use them without checking.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateDeviceStatusDataAdapter()
            table = CreateTableAndFillSchema(tableName)
            ' RowChanged and RowDeleted both route to Row_Changed, which tells them apart by
            ' e.Action rather than by which event fired.
            AddHandler ds.Tables(tableName).RowChanged, AddressOf Row_Changed
            AddHandler ds.Tables(tableName).RowDeleted, AddressOf Row_Changed
        End Sub

#End Region

#Region "Create DataAdapters"

        ''' <summary>
        ''' Select and delete use plain SQL while insert and update call stored procedures; each
        ''' command gets its own connection from GetNewConnection.
        ''' </summary>
        Private Shared Function CreateDeviceStatusDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim cmd As DbCommand

            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            'Select Command
            selectCommand.CommandText = "SELECT TimeZoneStatus.* FROM TimeZoneStatus " &
             "INNER JOIN [TimeZone] ON [TimeZone].ID = TimeZoneStatus.TimeZone_ID " &
             "WHERE TimeZoneStatus.Panel_ID = @Panel_ID And [TimeZone].Deleted=0"
            ' The select has only one parameter, so a Fill returns every status row of a single
            ' panel at a time.
            selectCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = selectCommand
            selectCommand.Connection = GetNewConnection()

            'Insert command
            With insertCommand
                .CommandText = "InsertTimeZoneStatus"
                .CommandType = CommandType.StoredProcedure
                .Connection = GetNewConnection()
                .Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Status", Enums.DbDataType.Bit, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            End With
            da.InsertCommand = insertCommand

            ' Update Command
            With updateCommand
                .CommandText = "UpdateTimeZoneStatus"
                .CommandType = CommandType.StoredProcedure
                .Connection = GetNewConnection()
                .Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                .Parameters.Add(CreateParameter("@Status", Enums.DbDataType.Bit, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            End With
            da.UpdateCommand = updateCommand

            cmd = deleteCommand
            ' Rows are matched on both key columns, so deleting one time zone's status leaves the
            ' same time zone's status on other panels untouched.
            cmd.CommandText = "DELETE FROM TimeZoneStatus WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID"
            cmd.Connection = GetNewConnection()
            cmd.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.DeleteCommand = deleteCommand

            Return da
        End Function
#End Region

#Region "Shared Methods"

        ' Populates a DataTable from database information.
        ' @param Panel_ID the Guid of the panel to get information about
        Public Shared Sub Populate(ByVal Panel_ID As Guid)
            ' Once a failed open has cleared CanConnect, every later Populate returns here at once
            ' and the cache keeps whatever it already holds.
            If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub

            ' A table whose schema could not be read earlier has no columns; the fill is retried
            ' here, and without a schema the method gives up quietly.
            If table.Columns.Count = 0 Then
                If FillSchema(table) = False Then
                    'The table could not fill schema
                    Exit Sub
                End If
            End If

            ' Clone copies columns and the primary key but no rows, so tempTable can use Rows.Find
            ' on the same composite key while holding only fresh server data.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            ' Locking the shared command keeps two threads from swapping the Panel_ID value or
            ' opening the same connection at once.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Panel_ID").Value = Panel_ID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' A failed open is logged and turned into the CanConnect flag instead of an
                    ' exception, so callers see an unchanged cache.
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                ' The Finally closes the connection even when Fill throws; the Fill exception
                ' still reaches the caller.
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' This query is deferred, so each use re-reads the cached table: the FirstOrDefault
            ' below sees the table after the removals that follow.
            Dim keysOnly As IEnumerable(Of DataRow) = _
                From x In ds.Tables(tableName) _
                           Where x.RowState <> DataRowState.Deleted _
                           AndAlso x.Item("Panel_ID") = Panel_ID

            SyncLock ds.Tables(tableName)
                For Each row In keysOnly.ToArray
                    ' A cached row is dropped only when the server no longer returns its key and
                    ' it is not a locally added row awaiting save, so unsaved additions survive a
                    ' refresh.
                    If tempTable.Rows.Find(New Object() {row.Item("Panel_ID"), row.Item("TimeZone_ID")}) Is Nothing _
                    And row.RowState <> DataRowState.Added Then
                        ds.Tables(tableName).Rows.Remove(row)
                    End If
                Next
            End SyncLock

            Dim modifiedRows() As DataRow

            Dim modifiedRowsList As New List(Of DataRow)

            ' Server rows are filtered by Panel_ID again, which also skips any row that is not for
            ' the requested panel.
            modifiedRows = New List(Of DataRow)(From x In tempTable _
                                                      Where x.RowState <> DataRowState.Deleted _
                                                      AndAlso x.Item("Panel_ID") = Panel_ID).ToArray

            Dim insertRows As New List(Of DataRow)

            For Each row In modifiedRows.ToArray
                Dim checkDevice As New With {.ID = row.Item("TimeZone_ID")}
                ' Matching is by TimeZone_ID alone, which is enough because keysOnly holds only
                ' rows of this panel. No match means the row is new; a match with a different
                ' Status is an update; an equal Status is skipped.
                Dim r As DataRow = keysOnly.FirstOrDefault(Function(x) x.Item("TimeZone_ID") = checkDevice.ID)
                If r Is Nothing Then
                    insertRows.Add(row)
                ElseIf r.Item("Status") <> row.Item("Status") Then
                    modifiedRowsList.Add(row)
                End If
            Next

            ' Change the rows that I want to change. Completely replaces old info.
            SyncLock ds.Tables(tableName)
                If insertRows.Count > 0 Then
                    ' Merging with preserveChanges False lets the server values replace any local
                    ' ones for the same key.
                    ds.Merge(insertRows.ToArray, False, MissingSchemaAction.Ignore)
                End If
                If modifiedRowsList.Count > 0 Then
                    ds.Merge(modifiedRowsList.ToArray, False, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Handles when rows are added or deleted.
        ''' </summary>
        ''' <param name="sender">The sending object.</param>
        ''' <param name="e">The event arguments.</param>
        ''' <remarks>A simple cover method to translate from literal to genric comands.</remarks>
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    ' New row created. Make sure this row came from the
                    ' server, not from a local creation.
                    If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TimeZoneStatusAdded(e.Row)
                Case DataRowAction.Delete
                    ' Row deleted.
                    RaiseEvent TimeZoneStatusRemoved(e.Row)
            End Select
        End Sub

        ''' <summary>
        ''' Each call queries the database through Populate before reading the cache, so the result
        ''' reflects the server plus any unsaved local rows.
        ''' </summary>
        Public Shared Function GetStatus(panel As Valvivio.Panel) As IEnumerable(Of Valvivio.TimeZoneStatus)
            ' Make sure to populate the table
            Populate(panel.ID)

            ' No columns means the schema never loaded, and querying would fail on the missing
            ' Panel_ID column.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Valvivio.TimeZoneStatus)()
            End If

            ' The query is deferred: each enumeration re-reads the table and builds new wrapper
            ' objects.
            Dim query = From row As DataRow In table.Rows _
                        Where row.RowState <> DataRowState.Deleted _
                        AndAlso CType(row("Panel_ID"), Guid) = panel.ID _
                        Select New Valvivio.TimeZoneStatus(row, panel)

            Return query
        End Function

        Public Shared Function Create(ByVal TimeZone_ID As Guid, ByVal Panel_ID As Guid) As DataRow
            Dim row As DataRow
            ' Returns Nothing when the key pair is already cached; otherwise the new row is not
            ' yet in the table and must be passed to Add.
            If ds.Tables(tableName).Rows.Contains(New Object() {Panel_ID, TimeZone_ID}) = False Then
                row = CreateRow(tableName, "TimeZone_ID", TimeZone_ID, "Panel_ID", Panel_ID)
                ' Status starts at 0, matching the one-byte Bit parameter the insert procedure
                ' receives.
                row.Item("Status") = 0
                Return row
            End If
            Return Nothing
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            Dim _isNewRow As Boolean = (row.RowState = DataRowState.Detached)
            ' Only a detached row with an unused key is added; any other row is ignored without
            ' error.
            If _isNewRow And (ds.Tables(tableName).Rows.Contains(New Object() {row.Item("Panel_ID"), row.Item("TimeZone_ID")}) = False) Then ds.Tables(tableName).Rows.Add(row)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Delete(ByVal ID As Guid)
            Return
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' Persists one row through this table's adapter inside the caller's transaction;
            ' AcceptChanges is a separate step for the caller.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Function Find(ByVal Panel_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow
            ' The key array must follow the table's primary key order, Panel_ID first, even though
            ' this method takes TimeZone_ID second.
            Return ds.Tables(tableName).Rows.Find(New Object() {Panel_ID, TimeZone_ID})
        End Function
#End Region

    End Class


End Namespace
