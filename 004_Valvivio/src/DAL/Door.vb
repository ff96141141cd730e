' Keeps an in-memory cache of door rows for each panel and keeps it in step with the database Door
' table. One shared adapter is built when the type initializes. It reads a panel's live rows,
' writes through the InsertDoor and UpdateDoor stored procedures, and deletes by setting Deleted =
' 1. Populate fetches a panel's rows into a clone, drops cached rows the database no longer
' returns, then merges only rows whose RowVersion is newer than the cached maximum, optionally
' keeping local edits. GetDoors refreshes through Populate before wrapping rows as Valvivio.Door
' objects, and the Save overloads pass the shared adapter to Common.Save.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Door
#Region "Events"
    ''' <summary>
    ''' Raised from OnRowChanged only for Add actions whose row is already Unchanged. Rows added by
    ''' local edits stay in the Added state and so do not raise it.
    ''' </summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
#End Region

    Private Shared tableName As String = "Door"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so the adapter exists
    ''' before the table is created.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDoorDataAdapter()

    Shared Sub New()
        ' This table is the one whose RowChanged event feeds OnRowChanged.
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub

    Private Shared Function CreateDoorDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim sqlCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        'Select Command
        sqlCommand.CommandText = "SELECT * FROM Door WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
        ' The select command owns one shared connection. Populate opens it and closes it around
        ' each Fill while holding a lock on the command.
        sqlCommand.Connection = GetNewConnection()
        ' The value is set on every call to Populate. Rows come back filtered to Deleted = 0 and
        ' ordered by Number.
        sqlCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = sqlCommand

        'Insert Command
        insertCommand.CommandText = "InsertDoor"
        insertCommand.CommandType = CommandType.StoredProcedure
        ' All parameters read the Current version of the column they name. The sixth argument is
        ' True only for Location, TimeZone_ID, DoorHeldOpenOutput_ID, ForcedEntryOutput_ID and
        ' DualCustodyTimeZone_ID.
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AccessibilityDoorHeldOpenTime", DbDataType.Int, 4, "AccessibilityDoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AccessibilityRelayUnlockTime", DbDataType.Int, 4, "AccessibilityRelayUnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DoorHeldOpenOutput_ID", DbDataType.UniqueIdentifier, 16, "DoorHeldOpenOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DoorHeldOpenTime", DbDataType.Int, 4, "DoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ForcedEntryOutput_ID", DbDataType.UniqueIdentifier, 16, "ForcedEntryOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OperationMode", DbDataType.Int, 4, "OperationMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@RelayUnlockTime", DbDataType.Int, 4, "RelayUnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DualCustodyTimeZone_ID", DbDataType.UniqueIdentifier, 16, "DualCustodyTimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DualCustodyTimeOut", DbDataType.Int, 4, "DualCustodyTimeOut", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DualCustodyOnMode", DbDataType.Int, 4, "DualCustodyOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DualCustodyOffMode", DbDataType.Int, 4, "DualCustodyOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ShuntOnly", DbDataType.Bit, 1, "ShuntOnly", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        'Update Command
        updateCommand.CommandText = "UpdateDoor"
        updateCommand.CommandType = CommandType.StoredProcedure
        ' The same 22 current-value parameters as the insert, plus two that read the row's
        ' Original version.
        updateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AccessibilityDoorHeldOpenTime", DbDataType.Int, 4, "AccessibilityDoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AccessibilityRelayUnlockTime", DbDataType.Int, 4, "AccessibilityRelayUnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DoorHeldOpenOutput_ID", DbDataType.UniqueIdentifier, 16, "DoorHeldOpenOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DoorHeldOpenTime", DbDataType.Int, 4, "DoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ForcedEntryOutput_ID", DbDataType.UniqueIdentifier, 16, "ForcedEntryOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OperationMode", DbDataType.Int, 4, "OperationMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@RelayUnlockTime", DbDataType.Int, 4, "RelayUnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DualCustodyTimeZone_ID", DbDataType.UniqueIdentifier, 16, "DualCustodyTimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DualCustodyTimeOut", DbDataType.Int, 4, "DualCustodyTimeOut", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DualCustodyOnMode", DbDataType.Int, 4, "DualCustodyOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DualCustodyOffMode", DbDataType.Int, 4, "DualCustodyOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ShuntOnly", DbDataType.Bit, 1, "ShuntOnly", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Supplies the 8-byte RowVersion as it was when the row was loaded, not any value changed
        ' since.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        'Delete Command
        deleteCommand.CommandText = "Update Door Set Deleted = 1 WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Returns without change when the database is marked unreachable. With keepChanges, cached
    ''' rows that carry local edits keep their current values. modifiedIDs names rows that must be
    ''' fetched even if the normal select no longer returns them.
    ''' </summary>
    Public Shared Sub Populate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        ' The schema is filled lazily; if the table still has no columns and FillSchema fails, the
        ' cache is left as it is.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the columns and primary key, which Rows.Find below depends on.
        Dim cloneTable As DataTable = ds.Tables(tableName).Clone()
        ' The parameter value and connection live on a shared command, so concurrent callers must
        ' not interleave here.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                ' Clearing CanConnect makes later calls to Populate and GetDoorName return early.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(cloneTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' This is a deferred query, evaluated again on each use. The Max calculation below
        ' therefore sees the cache after stale rows are removed. Added rows are local and unsaved,
        ' and Deleted rows are pending deletes, so neither is compared.
        Dim oldRows = ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Added AndAlso Equals(r("Panel_ID"), panelID))
        ' Modified IDs missing from the fetched set are queried again without the Deleted filter.
        ' For example, with modifiedIDs {A, B} and only A fetched, B is loaded here so its cached
        ' row is not removed below.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim sb As New System.Text.StringBuilder()
            For Each id As Guid In modifiedIDs
                If cloneTable.Rows.Find(id) Is Nothing Then sb.Append(String.Format("'{0}',", id.ToString()))
            Next
            If sb.Length > 0 Then
                ' Drops the trailing comma, so "'a','b'," becomes "'a','b'".
                sb.Remove(sb.Length - 1, 1)
                Using connection As DbConnection = GetNewConnection()
                    Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", tableName, panelID, sb.ToString), connection, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            ' Leaves the cache untouched when this second connection cannot be
                            ' opened.
                            Exit Sub
                        End Try
                        adapter.Fill(cloneTable)
                    End Using
                End Using
            End If
        End If

        SyncLock ds.Tables(tableName)
        ' ToArray takes a snapshot first, because removing rows changes the source of the deferred
        ' query. Rows.Remove drops the row outright instead of marking it Deleted, so no delete is
        ' later sent to the database.
        For Each oldRow As DataRow In oldRows.ToArray()
            If cloneTable.Rows.Find(oldRow("ID")) Is Nothing Then ds.Tables(tableName).Rows.Remove(oldRow)
        Next
        End SyncLock
        ' Only fetched rows whose RowVersion is above the highest cached one are applied. For
        ' example, with a cached maximum of 500, fetched rows at 480 and 520 give a list holding
        ' only the 520 row.
        Dim lastrv As Long = Common.GetMaxRowVersion(oldRows)
        Dim addedOrUpdatedRows = New List(Of DataRow)(cloneTable.AsEnumerable().Where(Function(r) TimestampOperators.Compare(r("RowVersion"), lastrv) > 0))
        Dim toAdd As DataTable = ds.Tables(tableName).Clone()
        Dim toMerge As DataTable = ds.Tables(tableName).Clone()
        ' Loops over an array copy because the list is changed inside the loop.
        For Each addedOrUpdatedRow As DataRow In addedOrUpdatedRows.ToArray()
            Dim modified As Object = addedOrUpdatedRow("ID")
            Dim oldRow As DataRow = oldRows.FirstOrDefault(Function(x) Equals(x("ID"), modified))
            If oldRow Is Nothing Then
                toAdd.ImportRow(addedOrUpdatedRow)
                addedOrUpdatedRows.Remove(addedOrUpdatedRow)
            Else
                ' With keepChanges, an unchanged cached row is merged with preserveChanges False
                ' and simply takes the fetched values. An edited row goes to toAdd, which is
                ' merged with preserveChanges True, so local values stay current and the fetched
                ' values become the originals. Without keepChanges every row is overwritten.
                If keepChanges AndAlso oldRow.RowState = DataRowState.Unchanged Then
                    toMerge.ImportRow(addedOrUpdatedRow)
                Else
                    toAdd.ImportRow(addedOrUpdatedRow)
                End If
            End If
        Next

        SyncLock ds.Tables(tableName)
            ' Merge pairs fetched and cached rows by primary key. Columns absent from the cached
            ' table are ignored.
            If toMerge.Rows.Count > 0 Then ds.Tables(tableName).Merge(toMerge, False, MissingSchemaAction.Ignore)
            If toAdd.Rows.Count > 0 Then ds.Tables(tableName).Merge(toAdd, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Any cached, non-deleted row listed in modifiedIDs whose Deleted column is True gets it
        ' reset to False. An Unchanged row then becomes Modified, so the next Save sends Deleted =
        ' 0 through UpdateDoor.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim rowsDeleted = ds.Tables(tableName).Rows.Cast(Of Object)().Where(Function(r) DirectCast(r, DataRow).RowState <> DataRowState.Deleted AndAlso (r("Deleted") = True And modifiedIDs.Contains(r("ID"))))
            For Each rowDeleted In rowsDeleted
                rowDeleted("Deleted") = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the shared helper, limited to rows whose Panel_ID matches.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    ''' <summary>
    ''' Always refreshes with keepChanges False first. Each call builds new Door objects around the
    ''' cached rows, skipping pending deletes, and orders them by Number.
    ''' </summary>
    Public Shared Function GetDoors(ByVal panel As Global.Valvivio.ACU) As IEnumerable(Of Valvivio.Door)
        Populate(panel.ID, False, Nothing)
        Dim doors = From row In ds.Tables(tableName).Rows
                    Where DirectCast(row, DataRow).RowState <> DataRowState.Deleted AndAlso CType(row("Panel_ID"), Guid) = panel.ID
                    Select New Valvivio.Door(DirectCast(row, DataRow), panel)
        Return From d In doors Order By d.Number
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Both Save overloads pass the shared adapter, so writes go through the insert, update and
    ''' soft-delete commands built above.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Passes the table name and True to AddRow.
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Opens a dedicated connection. It returns an empty string when the database is marked
    ''' unreachable, when the connection fails, or when no row has this ID. Only the first row read
    ''' is used.
    ''' </summary>
    Public Shared Function GetDoorName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Dim name As String = String.Empty
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = "SELECT [Name] FROM Door WHERE ID = @ID"
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return String.Empty
                End Try
                Using reader As DbDataReader = command.ExecuteReader()
                    If reader.Read Then
                        name = reader("Name")
                    End If
                End Using
            End Using
        End Using
        Return name
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which must already be open for ExecuteReader. If several rows
    ''' match, the loop keeps the last name read; if none match, the result is an empty string.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Dim name As String = String.Empty
        Using command As DbCommand = GetNewCommand(90)
            command.CommandText = "SELECT [Name] FROM Door WHERE ID = @ID"
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Connection = connection
            Using reader As DbDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read()
                        name = reader("Name")
                    End While
                End If
            End Using
        End Using
        Return name
    End Function

    ''' <summary>
    ''' Filters the table's RowChanged events down to rows that arrive in the Unchanged state and
    ''' forwards only those.
    ''' </summary>
    Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
    End Sub
End Class
End Namespace
