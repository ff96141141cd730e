' Caches each panel's IntrusionPartition rows in the shared table named by tableName and writes
' changes back through one shared data adapter. Populate refetches a panel's rows, drops cached
' rows the database no longer returns, and merges only rows with a RowVersion newer than the
' highest cached one, optionally keeping unsaved local edits. GetIntrusionPartitions runs Populate
' before wrapping the cached rows, and Save sends rows through the adapter. Each database call
' first checks DatabaseState.CanConnect and clears it when a connection fails to open, so later
' calls return early with empty or False results.
Namespace DAL
Friend Class IntrusionPartition
    ''' <summary>
    ''' Shared by every caller. The select command carries its own connection, so Populate locks on
    ''' it before setting the parameter and opening.
    ''' </summary>
    Private Shared theAdapter As Data.Common.DbDataAdapter
    Private Shared tableName As String = "IntrusionPartition"
    ''' <summary>
    ''' Built once by the shared constructor. A column count of zero means the schema could not be
    ''' loaded, and callers treat that as having no data.
    ''' </summary>
    Private Shared table As Data.DataTable

    ''' <summary>
    ''' Makes sure the IntrusionPartition table is filled with the rows of the given panel.
    ''' </summary>
    Public Shared Sub Populate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Return 'exit if there is no DB connection.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        ' Clone copies the schema with its primary key, which the Rows.Find calls below need.
        ' newtable receives only fresh database rows and never touches the cache directly.
        Dim newtable As Data.DataTable = ds.Tables(tableName).Clone 'just to get the schema
        ' Without this lock, two callers could overwrite each other's @Panel_ID or open the shared
        ' connection twice.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(newtable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deferred query over the cache. It is evaluated again each time it is enumerated, so the
        ' version scan and the lookup further down see the cache after stale rows are removed.
        Dim rows As IEnumerable(Of Data.DataRow) = From r As Data.DataRow In ds.Tables(tableName) Where (r.RowState <> Data.DataRowState.Deleted AndAlso _
                                                                                          Object.Equals(r("Panel_ID"), panelID))

        ' The select command skips rows flagged Deleted, so locally modified rows that were
        ' flagged on the server would vanish from newtable. Fetch them by ID so the removal loop
        ' keeps them.
        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim ids As New System.Text.StringBuilder
            For Each id As Guid In modifiedIDs
                If newtable.Rows.Find(id) Is Nothing Then
                    ids.Append(String.Format("'{0}',", id.ToString))
                End If
            Next
            If ids.Length > 0 Then
                ' Drops the trailing comma, so "'a','b'," becomes "'a','b'" for the IN list.
                ids.Remove(ids.Length - 1, 1)
                Using connection As Data.Common.DbConnection = GetNewConnection()
                    Using adapter As Data.Common.DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", tableName, panelID, ids.ToString), connection, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        adapter.Fill(newtable)
                    End Using
                End Using
            End If
        End If

        ' ToArray takes a snapshot, because removing rows from the table while the live query
        ' enumerates it would throw.
        For Each row As Data.DataRow In rows.ToArray
            ' A cached row for this panel that the database no longer returns is removed, even if
            ' it has local edits, unless it was fetched through modifiedIDs.
            If newtable.Rows.Find(row("ID")) Is Nothing Then
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next
        ' Computed after the removals, so only rows still cached set the threshold.
        Dim maxVersion As Long = Common.GetMaxRowVersion(rows)

        ' Only rows changed on the server since the cache was filled are merged. With a cached
        ' maximum of 500, fetched versions 480 and 520 merge only the 520 row.
        Dim rowsToMerge As New List(Of Data.DataRow)(From r As Data.DataRow In newtable Where TimestampOperators.Compare(r("RowVersion"), maxVersion) > 0)

        Dim tmp As Data.DataTable = ds.Tables(tableName).Clone
        Dim unchangedRows As Data.DataTable = ds.Tables(tableName).Clone
        For Each row As Data.DataRow In rowsToMerge.ToArray
            Dim originalrow As Data.DataRow = (From x As Data.DataRow In rows Where Object.Equals(x("ID"), row("ID"))).FirstOrDefault
            ' A row that is not cached yet is simply imported.
            If originalrow Is Nothing Then
                tmp.ImportRow(row)
                rowsToMerge.Remove(row)
            ElseIf keepChanges AndAlso originalrow.RowState = Data.DataRowState.Unchanged Then
                unchangedRows.ImportRow(row)
            Else
                ' Locally edited rows, or every existing row when keepChanges is False, are merged
                ' below with preserveChanges equal to keepChanges. That keeps the current local
                ' values while the original version takes the server's.
                tmp.ImportRow(row)
            End If
        Next
        SyncLock ds.Tables(tableName)
            If unchangedRows.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(unchangedRows, False, Data.MissingSchemaAction.Ignore)
            End If
            If tmp.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(tmp, keepChanges, Data.MissingSchemaAction.Ignore)
            End If
        End SyncLock

        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            ' Rows the caller modified that came back flagged Deleted are cleared again, so the
            ' pending local edit still shows the row as live.
            For Each row In From r In ds.Tables(tableName).Rows Where r.RowState <> Data.DataRowState.Deleted AndAlso r("Deleted") = True AndAlso modifiedIDs.Contains(If(r("ID"), Guid.Empty))
                row("Deleted") = False
            Next
        End If

    End Sub

    ''' <summary>
    ''' The result is a deferred query, so enumerating it later reflects the cache at that moment
    ''' rather than when Populate ran.
    ''' </summary>
    Public Shared Function GetIntrusionPartitions(ByVal panel As Valvivio.Panel) As IEnumerable(Of Valvivio.IntrusionPartition)
        Populate(panel.ID)
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.IntrusionPartition)()
        Else
            Return From row As Data.DataRow In ds.Tables(tableName).Rows Where row.RowState <> Data.DataRowState.Deleted AndAlso row.Field(Of Guid)("Panel_ID") = panel.ID Select New Valvivio.IntrusionPartition(row, panel)
        End If
    End Function

    Public Shared Sub Add(ByVal row As Data.DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Shared Function Find(ByVal partitionID As Guid) As Data.DataRow
        ' Looks up by primary key in the cache only, returning Nothing when the row is not loaded.
        ' It does not query the database.
        Return ds.Tables(tableName).Rows.Find(New Object() {partitionID})
    End Function

    Public Shared Function Create() As Data.DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As Data.DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As Data.DataRow, ByVal transaction As Data.Common.DbTransaction)
        ' A detached row that was never in a table is added first, so the adapter sees it as a
        ' pending insert.
        If row.RowState = System.Data.DataRowState.Detached AndAlso Not row.HasVersion(Data.DataRowVersion.Original) Then
            Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As Data.DataRow(), ByVal transaction As Data.Common.DbTransaction)
        For Each row In rows
            If row.RowState = System.Data.DataRowState.Detached AndAlso Not row.HasVersion(Data.DataRowVersion.Original) Then
                Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    Public Shared Sub AcceptChanges(ByVal row As Data.DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As Data.DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function GetPartitonName(ByVal Partition_ID As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        ' Reads straight from the database, bypassing the cache. It returns an empty string when
        ' there is no connection or no matching ID.
        Using con = GetNewConnection(), com = GetNewCommand("SELECT [Name] FROM [IntrusionPartition] WHERE [ID] = @ID", con, 90)
            com.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Partition_ID))
            Try
                con.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return String.Empty
            End Try
            ' CloseConnection closes con when the reader is disposed. SingleRow is enough because
            ' ID identifies one row.
            Using reader As Data.Common.DbDataReader = com.ExecuteReader(Data.CommandBehavior.CloseConnection Or Data.CommandBehavior.SingleRow)
                If reader.Read Then
                    Return reader("Name")
                End If
                Return String.Empty
            End Using
        End Using
    End Function

    Friend Shared Event PartitionChanged As EventHandler(Of Data.DataRowChangeEventArgs)

    ''' <summary>
    ''' Raises PartitionChanged only for deletes, rollbacks, commits and adds whose row is already
    ''' Unchanged when the event fires. Ordinary field edits and adds of still-pending rows stay
    ''' silent.
    ''' </summary>
    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As Data.DataRowChangeEventArgs)
        If ((e.Action = Data.DataRowAction.Add) And (e.Row.RowState = Data.DataRowState.Unchanged)) OrElse _
          e.Action = Data.DataRowAction.Delete OrElse _
          e.Action = Data.DataRowAction.Rollback OrElse _
          e.Action = Data.DataRowAction.Commit Then
            RaiseEvent PartitionChanged(sender, e)
        End If
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs once before any shared member is used, so the adapter and table exist before Populate
    ''' first runs. RowDeleted is routed through the same filter as RowChanged.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateIntrusionPartitionDataAdapter()

        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
        AddHandler table.RowDeleted, AddressOf OnRowChanged
    End Sub

    ''' <summary>
    ''' Insert and update call stored procedures with the row's current values. Update also passes
    ''' the original ID and original RowVersion, so it addresses the row as it was loaded.
    ''' </summary>
    Private Shared Function CreateIntrusionPartitionDataAdapter() As Data.Common.DbDataAdapter
        Dim adapter As Data.Common.DbDataAdapter = GetNewDataAdapter()
        'INSERT COMMAND
        Dim insertCommand As Data.Common.DbCommand = GetNewCommand(90)
        insertCommand.CommandText = "InsertIntrusionPartition"
        insertCommand.CommandType = Data.CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim deleteCommand As Data.Common.DbCommand = GetNewCommand(90)
        ' A delete only flags the row. Because the select command filters Deleted = 0, the row
        ' drops out of the next Populate, and Populate's removal loop then evicts it from the
        ' cache.
        deleteCommand.CommandText = "Update IntrusionPartition Set Deleted = 1 WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", System.Data.DataRowVersion.Original, False, Data.ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        'SELECT COMMAND
        Dim selectCommand As Data.Common.DbCommand = GetNewCommand(90)
        selectCommand.CommandText = "SELECT * FROM IntrusionPartition WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
        ' Only the select command is given its own connection here, and Populate opens and closes
        ' it around each Fill.
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        'UPDATE COMMAND
        Dim updateCommand As Data.Common.DbCommand = GetNewCommand(90)
        updateCommand.CommandText = "UpdateIntrusionPartition"
        updateCommand.CommandType = Data.CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", Data.DataRowVersion.Current, False, Data.ParameterDirection.Input))
        'oldkey Parameter
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", System.Data.DataRowVersion.Original, False, Data.ParameterDirection.Input))
        'RowVersion Parameter
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", Data.DataRowVersion.Original, False, Data.ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Counts DeviceStatus rows for this panel's partitions that have ArmedStatus 652. It returns
    ''' True only when the count is zero, and also returns False when no connection is available.
    ''' </summary>
    Public Shared Function AllDisarmed(panel_ID As Guid) As Boolean

        If Not DatabaseState.CanConnect Then Return False

        Dim SQLstr As String = _
            "SELECT Count(DeviceStatus.ArmedStatus) AS ArmedPartitions " & _
            "FROM DeviceStatus INNER JOIN IntrusionPartition ON IntrusionPartition.ID = DeviceStatus.Device_ID " & _
            "WHERE IntrusionPartition.Panel_ID = '" & panel_ID.ToString & "' AND DeviceStatus.ArmedStatus = 652 "


        Using con = GetNewConnection(), com = GetNewCommand(SQLstr, con, 90)
            Try
                con.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            End Try

            Using reader As Data.Common.DbDataReader = com.ExecuteReader

                ' COUNT always yields one row, so the outcome rests on the value. For example, 0
                ' returns True and 2 falls through to False.
                If reader.HasRows AndAlso reader.Read AndAlso reader("ArmedPartitions") = 0 Then
                    Return True
                End If

            End Using
        End Using

        Return False

    End Function

End Class
End Namespace
