' Keeps an in-memory cache of intrusion zone rows for each panel and syncs it with the
' IntrusionZone database table. A single shared data adapter reads one panel's rows and writes
' changes back through stored procedures and a flag-only delete. Populate pulls a panel's server
' rows into a scratch table, drops cached rows the server no longer has, and merges in only rows
' whose RowVersion is newer than the cache's highest. GetIntrusionZones wraps the cached rows in
' model objects. ZoneChanged lets listeners react when rows are loaded, deleted, committed or
' rolled back.
Imports Valvivio.Enums
Imports System.Data.Common
Imports Valvivio.DAL.Common
Imports Valvivio.DAL.DbExtensions
Imports System.Data.DataRowExtensions


Namespace DAL
Friend Class IntrusionZone
    Private Shared tableName As String = "IntrusionZone"
    ''' <summary>
    ''' One adapter shared by every caller, so its select parameter and connection are used under a
    ''' lock in Populate.
    ''' </summary>
    Private Shared theAdapter As System.Data.Common.DbDataAdapter = CreateIntrusionZoneDataAdapter()
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)


    ''' <summary>
    ''' Shared field initializers run before this body, so the table already exists when the
    ''' handlers are attached.
    ''' </summary>
    Shared Sub New()
        AddHandler table.RowChanged, AddressOf OnRowChanged
        AddHandler table.RowDeleted, AddressOf OnRowChanged
    End Sub


    Private Shared Function CreateIntrusionZoneDataAdapter() As DbDataAdapter
        Dim IntrusionZoneDataAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Reads only rows not flagged as deleted, so rows soft-deleted by the delete command
        ' vanish from later loads.
        Dim selectCommand As DbCommand = GetNewCommand(90)
        selectCommand.CommandText = "SELECT * FROM IntrusionZone WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        IntrusionZoneDataAdapter.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = GetNewCommand(90)
        insertCommand.CommandText = "InsertIntrusionZone"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        IntrusionZoneDataAdapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(90)
        updateCommand.CommandText = "UpdateIntrusionZone"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The row's original ID and RowVersion go to the procedure so it can match the exact
        ' version that was read, which gives optimistic concurrency.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        IntrusionZoneDataAdapter.UpdateCommand = updateCommand

        ' A deleted row is never removed from the database; only its Deleted flag is set, and the
        ' row is then filtered out by the select command.
        Dim deleteCommand As DbCommand = GetNewCommand(90)
        deleteCommand.CommandText = "Update IntrusionZone Set Deleted = 1 WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        IntrusionZoneDataAdapter.DeleteCommand = deleteCommand

        Return IntrusionZoneDataAdapter
    End Function

    ''' <summary>
    ''' Refreshes the panel's rows first. If Populate exits early because no connection is possible,
    ''' whatever is already cached is returned instead.
    ''' </summary>
    Public Shared Function GetIntrusionZones(panel As ICU) As ObjectModel.ObservableCollection(Of Valvivio.IntrusionZone)
        Populate(panel.ID)
        Dim IntrusionZones As ObjectModel.ObservableCollection(Of Valvivio.IntrusionZone) = New ObjectModel.ObservableCollection(Of Valvivio.IntrusionZone)

        ' Rows marked Deleted in memory are skipped because their current values can no longer be
        ' read.
        For Each dr As DataRow In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.Field(Of Guid)("Panel_ID") = panel.ID)
            IntrusionZones.Add(New Valvivio.IntrusionZone(dr, panel))
        Next


        Return IntrusionZones
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

#Region "Save"
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub
#End Region

#Region "Get/Add"
    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName, True)
    End Sub
#End Region

#Region "AcceptChanges"
    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub
#End Region

#Region "Populate"
    ''' <summary>
    ''' keepChanges together with modifiedIDs protects local edits. The listed rows survive even
    ''' when the server no longer returns them, and edited rows keep their current values during the
    ''' merge.
    ''' </summary>
    Public Shared Sub Populate(panelID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        ' A failed open elsewhere clears canConnect, so later calls skip the database instead of
        ' retrying it.
        If Not databaseState.canConnect Then Exit Sub

        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' Clone copies the columns and primary key without data, so Rows.Find on ID works on the
        ' scratch table.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone
        ' The lock keeps another thread from changing @Panel_ID or reusing the shared connection
        ' between setting the value and filling.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                databaseState.canConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                ' Closing in Finally releases the shared connection even if Fill throws, so the
                ' next caller can open it again.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Lazy query: each enumeration rereads the cache, so after the removal step below it no
        ' longer sees removed rows.
        Dim memView As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable.Where( _
                                    Function(r)
                                        Return Not r.RowState = DataRowState.Deleted AndAlso Equals(r("Panel_ID"), panelID)
                                    End Function)

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' Copying these rows into the server result makes them look present, so the removal
            ' step below leaves them in the cache.
            For Each dr In (From r In memView Where modifiedIDs.Contains(If(r("ID"), Guid.Empty))).ToArray

                If tempTable.Rows.Find(dr("ID")) Is Nothing Then
                    Dim newRow As DataRow = tempTable.NewRow()
                    For Each col As DataColumn In tempTable.Columns
                        newRow(col) = dr(col.ColumnName)
                    Next
                    tempTable.Rows.Add(newRow)
                End If
            Next
        End If

        ' remove any rows missing on server
        SyncLock ds.Tables(tableName)
        For Each dr As DataRow In memView.ToArray
            ' Rows in the Added state exist only locally and have not been saved yet, so a missing
            ' server row must not drop them.
            If tempTable.Rows.Find(dr("ID")) Is Nothing And Not dr.RowState = DataRowState.Added Then
                ds.Tables(tableName).Rows.Remove(dr)
            End If
        Next
        End SyncLock

        ' Taken after stale rows are removed. For example, with a cached maximum of 500 and server
        ' rows at 480 and 520, only the row at 520 is imported.
        Dim rv As Long = Common.GetMaxRowVersion(memView)


        ' merge in the rows newly arrived from server
        Dim importRows As List(Of DataRow) = New List(Of DataRow)(From r In tempTable Where TimestampOperators.Compare(r("RowVersion"), rv) > 0)

        Dim dsTemp As DataTable = ds.Tables(tableName).Clone
        Dim dsTempKeptChanges As DataTable = ds.Tables(tableName).Clone
        For Each dr In importRows.ToArray
            Dim dbrowid As Object = dr("ID")
            ' Decides the merge mode by whether the server row already has a cached counterpart.
            Dim DSRow As DataRow = memView.FirstOrDefault(Function(x) Equals(x("ID"), dbrowid))
            If DSRow Is Nothing Then
                dsTemp.ImportRow(dr)
                importRows.Remove(dr)
            Else
                ' Unchanged cached rows have no local edits to protect, so they are merged
                ' separately with preserveChanges False and fully take the server values.
                If keepChanges AndAlso DSRow.RowState = DataRowState.Unchanged Then
                    ' we cannot use importrow as it would overwrite original row value, merge does that fine.
                    dsTempKeptChanges.ImportRow(dr)
                Else
                    ' A new row, or a cached row merged with keepChanges True. In the second case
                    ' Merge keeps the local current values but replaces the original values with
                    ' the server's, so the next update sends the newer RowVersion.
                    dsTemp.ImportRow(dr)
                End If
            End If
        Next

        ' Both merges run under the same lock as the removal step, so other code locking this
        ' table never sees a half-applied refresh.
        SyncLock ds.Tables(tableName)
            If dsTempKeptChanges.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(dsTempKeptChanges, False, MissingSchemaAction.Ignore)
            End If
            If dsTemp.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(dsTemp, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock
    End Sub
#End Region

    ''' <summary>
    ''' Gets the highest RowVersion for the panel through the shared helper, using Panel_ID as the
    ''' filter column.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function


    ''' <summary>
    ''' Queries the database directly rather than the cache. It returns an empty string when the
    ''' database is unreachable, the open fails, or no row has this ID.
    ''' </summary>
    Public Shared Function GetZoneName(Zone_ID As Guid) As String

        If Not databaseState.canConnect Then Return String.Empty

        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand("SELECT [Name] FROM [IntrusionZone] WHERE [ID] = @ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", Zone_ID))
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    databaseState.canConnect = False
                    Return String.Empty
                End Try

                ' CloseConnection closes the connection when the reader is disposed, and SingleRow
                ' limits the read to the first match.
                Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                    If reader.Read Then
                        Return CStr(reader.Item("Name"))
                    Else
                        Return String.Empty
                    End If
                End Using
            End Using
        End Using

    End Function

    Friend Shared Event ZoneChanged As EventHandler(Of DataRowChangeEventArgs)

    Private Shared Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Add is reported only for rows already in the Unchanged state, which skips rows still in
        ' the Added state. Deletes, rollbacks and commits are always reported.
        If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse e.Action = DataRowAction.Delete _
                    OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
            RaiseEvent ZoneChanged(sender, e)
        End If
    End Sub

End Class
End Namespace
