Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Shared data access for the E-Plex door groups of the sites: one adapter, one cached table
    ''' and one set of events serve the whole process.
    ''' </summary>
    Friend Class DoorGroup

#Region " Events "

        ''' <summary>
        ''' A door group edited locally was deleted in the database meanwhile. The row carries the
        ''' local values, added again, so that saving recreates the group.
        ''' </summary>
        Public Shared Event RemovedFromDatabase(ByVal row As DataRow)

        ''' <summary>
        ''' A door group of the site found new in the database, with its row as cached.
        ''' </summary>
        Public Shared Event DoorGroupAdded(ByVal row As DataRow, ByVal siteID As Guid)

        ''' <summary>
        ''' A door group of the site no longer in the database, raised before its row leaves the
        ''' cache.
        ''' </summary>
        Public Shared Event DoorGroupDeleted(ByVal id As Guid, ByVal siteID As Guid)

#End Region

#Region " Fields "

        ''' <summary>
        ''' Name of the table both in the database and in the cached data set, so every lookup in
        ''' ds.Tables goes through it.
        ''' </summary>
        Private Shared ReadOnly tableName As String = "DoorGroup"

        ''' <summary>
        ''' One adapter serves the whole process, and its select command owns a connection of its
        ''' own. Populate therefore locks on that command while it sets the site parameter, opens,
        ''' fills and closes.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateDoorGroupDataAdapter()

        ''' <summary>
        ''' Stays without columns when the schema cannot be read. Populate and Refresh try
        ''' FillSchema on it again before each load, and GetDoorGroups returns nothing while it
        ''' stays empty.
        ''' </summary>
        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

#End Region

#Region " Data Adapter "

        Private Shared Function CreateDoorGroupDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            ' Each command starts with a 90 second timeout; the delete command's timeout is raised
            ' to 300 further down.
            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            ' Groups flagged Deleted are never loaded, so to MergeRows a group flagged deleted
            ' looks the same as one removed outright.
            selectCommand.CommandText = "SELECT * FROM DoorGroup WHERE Site_ID = @Site_ID AND Deleted = 0 ORDER BY Name"
            ' Only the select command gets a connection here. Save hands the insert, update and
            ' delete commands to Common.Save together with the caller's transaction.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertDoorGroup"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' The insert binds every column, ID included, to the row's Current values, so the row
            ' written carries the key it already has in the cache.
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateDoorGroup"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update identifies the row by its Original ID and sends its Original RowVersion,
            ' the values as last loaded. The ID is never sent as a new value, so a changed ID is
            ' not written.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            deleteCommand.CommandText = "sp_deleteDoorGroup"
            deleteCommand.CommandType = CommandType.StoredProcedure
            deleteCommand.CommandTimeout = 300
            ' A row marked deleted exposes only Original values, so the key must be read from that
            ' version.
            deleteCommand.Parameters.Add(CreateParameter("@doorGroupID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Set in Delete from the current principal just before each delete.
            deleteCommand.Parameters.Add(CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

#End Region

#Region " Populate "

        ''' <summary>
        ''' Brings the site's cached door groups in line with the database. Groups gone from it
        ''' raise DoorGroupDeleted and leave the cache, unless edited locally with keepChanges: those
        ''' are added again and announced through RemovedFromDatabase, so that a save recreates them.
        ''' New groups join the cache and raise DoorGroupAdded; newer rows are merged, keeping local
        ''' edits with keepChanges. Does nothing while CanConnect is False.
        ''' </summary>
        Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False)
            ' While the database is marked unreachable the cache is left as it is, so callers such
            ' as GetDoorGroups see the last loaded rows.
            If Not DatabaseState.CanConnect Then Exit Sub
            ' If the schema still cannot be read, nothing is loaded or merged.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Clone copies the cached table's columns and primary key but no rows. The key is what
            ' lets MergeRows call tempTable.Rows.Find.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            ' The command, its @Site_ID value and its connection are shared by every caller.
            ' Setting the parameter, filling and closing must therefore happen under one lock, or
            ' another site's parameter or a closed connection could slip in between.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    ' A failed open is logged and sets CanConnect to False, which raises
                    ' DatabaseStateChanged and makes later calls skip the database. Exit Sub also
                    ' releases the lock.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' An exception from Fill still closes the connection in Finally and then
                    ' reaches the caller, with the cache untouched.
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The merge runs outside the adapter lock; it locks the cached table itself around
            ' each change.
            MergeRows(tempTable, SiteRows(siteID), siteID, keepChanges)
        End Sub

        ''' <summary>
        ''' Reloads one door group, as Populate does for a site.
        ''' </summary>
        Public Shared Sub Refresh(ByVal doorGroupID As Guid, Optional ByVal keepChanges As Boolean = False)
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Added or detached rows were never saved, so there is nothing in the database to
            ' reload them from.
            Dim localRow As DataRow = Find(doorGroupID)
            If localRow Is Nothing OrElse localRow.RowState = DataRowState.Added OrElse localRow.RowState = DataRowState.Detached Then Exit Sub
            ' Reading the Default version of a deleted row throws, so its site is taken from the
            ' Original values.
            Dim version As DataRowVersion = If(localRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
            Dim siteID As Guid = CType(localRow("Site_ID", version), Guid)

            Dim tempTable As DataTable = ds.Tables(tableName).Clone()
            ' A private connection and adapter are used, so no lock on the shared select command
            ' is needed. When OpenConnection fails, nothing is merged.
            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Exit Sub
                ' Because of the Deleted = 0 filter, a group flagged deleted since it was cached
                ' comes back empty, and MergeRows treats it as removed.
                Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM DoorGroup WHERE ID = @ID AND Deleted = 0", connection, 90)
                    adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, doorGroupID))
                    adapter.Fill(tempTable)
                End Using
            End Using

            ' Only this one row is checked for removal, but MergeRows still takes the highest
            ' RowVersion over the whole site.
            MergeRows(tempTable, New DataRow() {localRow}, siteID, keepChanges)
        End Sub

        ''' <summary>
        ''' Works in two passes. First, each cached row missing from tempTable is dropped, or
        ''' re-added as new when it is edited and keepChanges is set. Then each fetched row is
        ''' imported if unknown, or merged into the cache when newer or when changes are not kept.
        ''' </summary>
        Private Shared Sub MergeRows(ByVal tempTable As DataTable, ByVal localRows As IEnumerable(Of DataRow), ByVal siteID As Guid, ByVal keepChanges As Boolean)
            ' ToArray fixes the list first, because localRows may be a lazy query over the very
            ' table whose rows are removed below.
            For Each row As DataRow In localRows.ToArray()
                ' Rows added locally are not in the database yet, so their absence from tempTable
                ' means nothing.
                If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Detached Then Continue For
                Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
                Dim id As Object = row("ID", version)
                If tempTable.Rows.Find(id) IsNot Nothing Then Continue For

                ' Only edited rows survive; an unchanged or deleted row is dropped even with
                ' keepChanges.
                If keepChanges AndAlso row.RowState = DataRowState.Modified Then
                    ' The local values survive in a row added anew.
                    Dim copy As DataRow = ds.Tables(tableName).NewRow()
                    ' Read-only columns cannot be set and are skipped. The copy is in the Added
                    ' state, so saving it runs the insert command.
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        If Not column.ReadOnly Then copy(column) = row(column)
                    Next
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                        ds.Tables(tableName).Rows.Add(copy)
                    End SyncLock
                    ' Raised after the swap, so handlers receive the row that now stands in the
                    ' cache.
                    RaiseEvent RemovedFromDatabase(copy)
                Else
                    ' Raised before the removal, so handlers can still reach the row through Find.
                    RaiseEvent DoorGroupDeleted(CType(id, Guid), siteID)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Taken after the removals above, over the remaining cached rows of the site, deleted
            ' ones included.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(SiteRows(siteID))
            Dim updatedRows As DataTable = ds.Tables(tableName).Clone()
            Dim addedIDs As New List(Of Object)

            For Each row As DataRow In tempTable.Rows
                Dim localRow As DataRow = Find(CType(row("ID"), Guid))
                ' Unknown rows are imported as copies. Only their IDs are kept, because the event
                ' must pass the cached copy, not the fetched row.
                If localRow Is Nothing Then
                    ds.Tables(tableName).ImportRow(row)
                    addedIDs.Add(row("ID"))
                ElseIf TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0 OrElse Not keepChanges Then
                    updatedRows.ImportRow(row)
                End If
            Next

            SyncLock ds.Tables(tableName)
                If updatedRows.Rows.Count > 0 Then
                    ' Merge matches rows by primary key. With keepChanges the local current values
                    ' are preserved; otherwise the fetched values overwrite them.
                    ds.Tables(tableName).Merge(updatedRows, keepChanges, MissingSchemaAction.Ignore)
                    ' Without keepChanges, any row still marked Modified has its edits rejected.
                    ' It ends Unchanged, so no save is pending for it.
                    If Not keepChanges Then
                        For Each row As DataRow In updatedRows.Rows
                            Dim localRow As DataRow = Find(CType(row("ID"), Guid))
                            If localRow IsNot Nothing AndAlso localRow.RowState = DataRowState.Modified Then localRow.RejectChanges()
                        Next
                    End If
                End If
            End SyncLock

            For Each id As Object In addedIDs
                ' Raised after the lock is released, passing the row as now held in the cache.
                RaiseEvent DoorGroupAdded(Find(CType(id, Guid)), siteID)
            Next
        End Sub

        ''' <summary>
        ''' The cached rows of the site, deleted ones included.
        ''' </summary>
        Private Shared Function SiteRows(ByVal siteID As Guid) As IEnumerable(Of DataRow)
            ' A lazy query that reads the table anew each time it is enumerated; deleted rows are
            ' matched by their Original Site_ID.
            Return From row As DataRow In ds.Tables(tableName)
                   Where Object.Equals(row("Site_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), siteID)
        End Function

#End Region

#Region " Reads "

        Public Shared Function GetDoorGroups(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.DoorGroup)
            ' Populate reloads the site first; when the database is unreachable, it is skipped and
            ' the cached rows are used.
            Populate(site.ID)

            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DoorGroup)()

            ' Rows marked deleted are left out. ToList builds the objects now, so later changes to
            ' the cache do not alter the returned list.
            Return (From row As DataRow In ds.Tables(tableName)
                    Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), site.ID)
                    Order By CStr(row("Name"))
                    Select New Valvivio.DoorGroup(row, site)).ToList()
        End Function

        Public Shared Function Find(ByVal doorGroupID As Guid) As DataRow
            ' Searches by primary key and returns Nothing when no row matches; rows marked deleted
            ' are found too.
            Return ds.Tables(tableName).Rows.Find(doorGroupID)
        End Function

        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
        End Function

        ''' <summary>
        ''' True when a door of the group, still in use, is assigned to a gateway. A failed
        ''' connection answers True, so that nothing is deleted blind.
        ''' </summary>
        Public Shared Function HasDoorsAssignedToGateway(ByVal doorGroup As Valvivio.DoorGroup) As Boolean
            If Not DatabaseState.CanConnect Then Return True

            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Return True
                ' Counts the group's doors that are not flagged deleted and have a Gateway_ID. A
                ' count of 0 answers False; 1 or more answers True.
                Using command As DbCommand = GetNewCommand("SELECT COUNT(*) FROM EPlexDoor WHERE DoorGroup_ID = @DoorGroup_ID AND Deleted = 0 AND Gateway_ID IS NOT NULL", connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, doorGroup.ID))
                    Return CInt(command.ExecuteScalar()) > 0
                End Using
            End Using
        End Function

#End Region

#Region " Writes "

        ''' <summary>
        ''' A new detached row; Deleted is set because the column allows no NULL.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName, "Deleted", False)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            ' The parameter lives on the shared delete command, so it is set before every delete.
            ' DirectCast throws when the current principal is not a ValvivioPrincipal.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Writes the row; a row never added to the cache joins it first.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' The row must sit in the cached table before the shared adapter can write it.
            If row.RowState = DataRowState.Detached Then AddRow(row, tableName, True)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

#End Region

    End Class
End Namespace
