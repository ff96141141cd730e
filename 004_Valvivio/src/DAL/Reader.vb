Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for the reader rows of all panels (table Reader). Readers are deleted
''' by setting their Deleted flag.
''' </summary>
Friend Class Reader

    ''' <summary>
    ''' Caches the reader rows of panels in the shared data set and moves them to and from the
    ''' database through one adapter, built when the class is first used. Populate fills a clone of
    ''' the cached table with one panel's stored rows, drops cached rows the database no longer
    ''' returns, and merges only rows that are new to the cache or carry a higher RowVersion than
    ''' the cache held. Callers then read rows with GetReaderRows, make rows with Create and Add,
    ''' and write each row through Save inside their own transaction. Populate locks the shared
    ''' select command while filling and the cached table while changing it.
    ''' </summary>
    Private Shared tableName As String = "Reader"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the Shared Sub New body, so the adapter exists before
    ''' the schema is read; only its select command is given a connection here.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateReaderDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateReaderDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' Rows flagged Deleted never reach the cache through this query, which is why Populate
        ' fetches listed modified rows separately when they may have been flagged.
        selectCommand.CommandText = "SELECT * FROM Reader WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertReader"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Direction", DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AntiPassback", DbDataType.Bit, 1, "AntiPassback", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@RTE", DbDataType.Bit, 1, "RTE", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZoneOffMode", DbDataType.Int, 4, "TimeZoneOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateReader"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Direction", DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AntiPassback", DbDataType.Bit, 1, "AntiPassback", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@RTE", DbDataType.Bit, 1, "RTE", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZoneOnMode", DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZoneOffMode", DbDataType.Int, 4, "TimeZoneOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The row's ID goes twice, as its current and its original value, together with the
        ' original RowVersion, so UpdateReader receives both the key the row has now and the key
        ' and version it was read with.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        ' Deleting a reader only sets its flag, matching on ID alone with no RowVersion; the row
        ' stays stored, where Populate can fetch and undelete it when its ID is passed in
        ' modifiedIDs.
        deleteCommand.CommandText = "UPDATE Reader SET Deleted = 1 WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Reloads the panel's readers into the cache. Stored rows newer than the cached ones are
    ''' merged in (with keepChanges a row edited here keeps its edits and takes the stored values
    ''' as its original ones); cached rows no longer stored leave the cache, except unsaved new
    ''' ones. The locally modified rows listed in modifiedIDs are fetched even when deleted in the
    ''' database, and are then undeleted.
    ''' </summary>
    Public Shared Sub Populate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Without a connection or a schema the cache is left as it is and nothing is raised to the
        ' caller.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the columns and primary key but no rows, so fetched holds only this panel's
        ' stored rows and Rows.Find works on it.
        Dim fetched As DataTable = ds.Tables(tableName).Clone()
        ' The adapter and its select command are shared by every caller; the lock keeps one
        ' caller's @Panel_ID and open connection from being changed by another before Fill ends.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            ' Leaving here releases the lock and skips the merge, so a failed open leaves the
            ' cache untouched.
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        If keepChanges AndAlso modifiedIDs IsNot Nothing Then
            For Each id As Guid In modifiedIDs
                ' Only IDs missing from the first fetch are read again; a row flagged Deleted in
                ' the database is one such case, since the first query skips it.
                If fetched.Rows.Find(id) IsNot Nothing Then Continue For
                Using connection As DbConnection = GetNewConnection()
                    ' A connection failure here abandons the whole reload, including the rows
                    ' already fetched.
                    If Not OpenConnection(connection) Then Exit Sub
                    ' This query has no Deleted filter but keeps the Panel_ID test, so an ID that
                    ' now belongs to another panel is not fetched.
                    Using command As DbCommand = GetNewCommand("SELECT * FROM Reader WHERE ID = @ID AND Panel_ID = @Panel_ID", connection, 90)
                        command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
                        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panelID))
                        Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                            adapter.Fill(fetched)
                        End Using
                    End Using
                End Using
            Next
        End If

        SyncLock ds.Tables(tableName)
            ' ToList takes a snapshot, so the loop below can remove rows from the table while
            ' walking it.
            Dim cached As List(Of DataRow) = ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Equals(r("Panel_ID"), panelID)).ToList()
            ' Taken before any removal, so the comparison below measures stored rows against
            ' everything the cache held for this panel.
            Dim lastRowVersion As Long = Common.GetMaxRowVersion(cached)
            For Each row As DataRow In cached
                ' Remove, not Delete: the row leaves the cache without becoming a pending delete
                ' that a later Save would send. Unsaved Added rows stay although the database has
                ' no copy; Modified rows absent from fetched are dropped with their edits.
                If row.RowState <> DataRowState.Added AndAlso fetched.Rows.Find(row("ID")) Is Nothing Then ds.Tables(tableName).Rows.Remove(row)
            Next
            Dim newer As DataTable = ds.Tables(tableName).Clone()
            For Each row As DataRow In fetched.Rows
                ' A stored row goes in when its RowVersion is above the cache's highest, say 1005
                ' against 1000, or when the cache lacks its ID; a row at 990 that is already
                ' cached is skipped, and its cached copy, edits included, stays as it is.
                If TimestampOperators.Compare(CType(row("RowVersion"), Byte()), lastRowVersion) > 0 OrElse ds.Tables(tableName).Rows.Find(row("ID")) Is Nothing Then newer.ImportRow(row)
            Next
            ' With keepChanges False the stored values overwrite local edits of the merged rows;
            ' columns the cached table lacks are ignored.
            If newer.Rows.Count > 0 Then ds.Tables(tableName).Merge(newer, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        If keepChanges AndAlso modifiedIDs IsNot Nothing Then
            ' Runs after the merge, outside the lock, and only for IDs the caller listed; setting
            ' Deleted back to False leaves the row Modified, so the next Save writes it undeleted.
            For Each row As DataRow In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso CBool(r("Deleted")) AndAlso modifiedIDs.Contains(CType(r("ID"), Guid))).ToList()
                row("Deleted") = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' The cached rows of the panel's readers, by number.
    ''' </summary>
    Public Shared Function GetReaderRows(ByVal panelID As Guid) As IEnumerable(Of DataRow)
        ' The returned list does not change with later adds and removes, but the rows in it are
        ' the cached rows themselves.
        Return ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Equals(r("Panel_ID"), panelID)).OrderBy(Function(r) CInt(r("Number"))).ToList()
    End Function

    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    Public Shared Function Create() As DataRow
        ' Only presets Deleted to False on the new row; unlike ResponseInstruction.Create it does
        ' not call AddRow, which Add does.
        Return CreateRow(tableName, "Deleted", False)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        ' The only delete statement theAdapter holds flags the row rather than removing it.
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

End Class
End Namespace
