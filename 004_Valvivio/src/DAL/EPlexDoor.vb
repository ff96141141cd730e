' Caches ePlex door rows in shared DataTables and runs the SQL that surrounds them. Populate and
' PopulateUnassignedEPlexDoors fetch fresh rows through shared adapters. They drop cached rows the
' database no longer returns, merge newer ones, and raise events so listeners learn of removed
' doors and changed gateways. The Get methods call them first and then wrap the cached rows in
' Valvivio.EPlexDoor objects. Edits go back through Create, Add, Delete and Save, which all use
' the one adapter built in the shared constructor. The other functions open their own connections
' for single lookups and for checks that count credentials per door against a per-model cap.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Every member is shared, so the adapters, their commands and the cached tables form one set for
''' all callers. Concurrent callers meet only at the SyncLock blocks around the select commands and
''' the cached tables.
''' </summary>
Friend Class EPlexDoor

    ''' <summary>
    ''' Re-raises the cached table's RowChanged event, but only for the added rows that OnRowChanged
    ''' lets through.
    ''' </summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
    ''' <summary>
    ''' Raised by Populate after both merges, once per cached row whose Gateway_ID differed from the
    ''' freshly fetched value, passing that cached row.
    ''' </summary>
    Friend Shared Event GatewayChanged(ByVal row As DataRow)
    ''' <summary>
    ''' Raised by Populate with a row's original ID just before that row leaves the cache because
    ''' the database no longer returned it for its door group.
    ''' </summary>
    Friend Shared Event DoorDeleted(ByVal Door_ID As Guid)

    ''' <summary>
    ''' Key for finding the cached table in ds.Tables, and the name handed to the schema and row
    ''' helpers.
    ''' </summary>
    Private Shared tableName As String = "EPlexDoor"
    Private Shared table As DataTable
    ''' <summary>
    ''' A single adapter for all callers. Populate sets the DoorGroup_ID parameter of its select
    ''' command under a lock, and every Save goes through its insert, update and delete commands.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' Same filtered re-raise as RowChanged, applied to the unassigned table through
    ''' OnUnassignedRowChanged.
    ''' </summary>
    Friend Shared Event UnassignedRowChanged As EventHandler(Of DataRowChangeEventArgs)
    ''' <summary>
    ''' Raised by PopulateUnassignedEPlexDoors with the original ID of each cached unassigned door
    ''' the database no longer lists, before that row is removed.
    ''' </summary>
    Friend Shared Event DoorRemoved(ByVal Door_ID As Guid)

    Private Shared unassignedTableName As String = "UnassignedEPlexDoor"
    Private Shared unassignedTable As DataTable
    ''' <summary>
    ''' Holds only a select command, so rows of the unassigned table are read through it and never
    ''' saved through it.
    ''' </summary>
    Private Shared unassignedEPlexDoorsDataAdapter As DbDataAdapter

    ''' <summary>
    ''' Runs once, before the class is first used. Both adapters are built before their tables, and
    ''' each RowChanged handler is attached only after its table exists. The unassigned table is
    ''' created from its own name together with tableName.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateEPlexDoorDataAdapter()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
        unassignedEPlexDoorsDataAdapter = CreateUnassignedEPlexDoorsDataAdapter()
        unassignedTable = CreateTableAndFillSchema(unassignedTableName, tableName)

        AddHandler unassignedTable.RowChanged, AddressOf OnUnassignedRowChanged
    End Sub

    ''' <summary>
    ''' Builds the adapter used by Populate and by both Save overloads. Only the select command is
    ''' given a connection here; insert, update and delete get none in this method.
    ''' </summary>
    Private Shared Function CreateEPlexDoorDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeout)
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeout)
        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeout)
        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeout)

        '
        'selectCommand
        '
        selectCommand.CommandText = "SELECT * FROM EPlexDoor WHERE DoorGroup_ID = @DoorGroup_ID AND Deleted = 0 "
        ' The select reads one door group at a time and leaves out rows with Deleted set.
        ' Soft-deleted doors therefore reach the cache only through the extra query in Populate.
        selectCommand.Connection = GetNewConnection()
        ' Populate overwrites this value before each Fill, so the source column has no effect on
        ' reads.
        selectCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand


        '
        'insertCommand
        '
        insertCommand.CommandText = "InsertEPlexDoor"
        ' Every insert parameter is bound to the Current version, so the procedure receives the
        ' row exactly as edited locally.
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Gateway_ID", DbDataType.UniqueIdentifier, 16, "Gateway_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LockModel", DbDataType.Int, 4, "LockModel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IsWireless", DbDataType.Bit, 1, "IsWireless", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UnlockTime", DbDataType.Int, 4, "UnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DoorHeldOpenTime", DbDataType.Int, 4, "DoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@BuzzerVolume", DbDataType.Int, 4, "BuzzerVolume", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TamperCount", DbDataType.Int, 4, "TamperCount", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ShuntTimer", DbDataType.Int, 4, "ShuntTimer", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ManualPassageDuration", DbDataType.Int, 4, "ManualPassageDuration", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FunctionType", DbDataType.Int, 4, "FunctionType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ZAC", DbDataType.Int, 4, "ZAC", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@BootVersion", DbDataType.NVarChar, 10, "BootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@P3Capability", DbDataType.Int, 4, "P3Capability", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        ''
        ''updateCommand
        ''
        updateCommand.CommandText = "UpdateEPlexDoor"
        ' Update sends the Current value of each editable column but identifies the row by the
        ' last two parameters, which take the Original version.
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@DoorGroup_ID", DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Gateway_ID", DbDataType.UniqueIdentifier, 16, "Gateway_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LockModel", DbDataType.Int, 4, "LockModel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IsWireless", DbDataType.Bit, 1, "IsWireless", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UnlockTime", DbDataType.Int, 4, "UnlockTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DoorHeldOpenTime", DbDataType.Int, 4, "DoorHeldOpenTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@BuzzerVolume", DbDataType.Int, 4, "BuzzerVolume", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TamperCount", DbDataType.Int, 4, "TamperCount", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ShuntTimer", DbDataType.Int, 4, "ShuntTimer", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ManualPassageDuration", DbDataType.Int, 4, "ManualPassageDuration", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FunctionType", DbDataType.Int, 4, "FunctionType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ZAC", DbDataType.Int, 4, "ZAC", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@BootVersion", DbDataType.NVarChar, 10, "BootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@P3Capability", DbDataType.Int, 4, "P3Capability", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Using the Original version means the procedure sees the ID and RowVersion as they were
        ' fetched, whatever local edits followed.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion is sent as 8 bytes of binary data.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        ''
        ''deleteCommand
        ''
        deleteCommand.CommandText = "sp_deleteEPlexDoor"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' The delete procedure gets a fixed 300-second timeout in place of CommandTimeout.
        deleteCommand.CommandTimeout = 300
        ' ADO.NET exposes no Current version on a deleted row, so the key has to come from the
        ' Original version.
        deleteCommand.Parameters.Add(CreateParameter("@ePlexDoorID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column. Delete sets its value on this shared command, and
        ' it is never read from the row.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

    ''' <summary>
    ''' Builds the select-only adapter for doors that are not yet placed on a gateway.
    ''' </summary>
    Private Shared Function CreateUnassignedEPlexDoorsDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        'Select Command
        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeout)
        ' Returns wireless, non-deleted doors with no gateway, limited to door groups whose site
        ' is listed for the given principal and session in ValvivioPrincipalWorkingSites. Only
        ' EPlexDoor.* is selected, so the Site join adds no columns; it only drops doors whose
        ' site row is absent.
        selectCommand.CommandText = "SELECT EPlexDoor.* " & _
                                    "FROM EPlexDoor " & _
                                    "INNER JOIN DoorGroup DG WITH (NOLOCK) ON DG.ID = EPlexDoor.DoorGroup_ID " & _
                                    "INNER JOIN ValvivioPrincipalWorkingSites KPS WITH (NOLOCK) ON KPS.Site_ID = DG.Site_ID " & _
                                    "INNER JOIN [Site] WITH (NOLOCK) ON [Site].ID = DG.Site_ID " & _
                                    "WHERE EPlexDoor.Deleted = 0 " & _
                                    "AND EPlexDoor.Gateway_ID IS NULL " & _
                                    "AND EPlexDoor.IsWireless = 1 " & _
                                    "AND KPS.ValvivioPrincipal_ID = @Principal_ID " & _
                                    "AND KPS.Session_ID = @Session_ID"
        selectCommand.Connection = GetNewConnection()
        ' PopulateUnassignedEPlexDoors writes both values directly before each Fill, so their
        ' source columns are never used.
        selectCommand.Parameters.Add(CreateParameter("@Principal_ID", DbDataType.UniqueIdentifier, 16, "Principal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        Return adapter

    End Function

    ''' <summary>
    ''' Refreshes the cached rows of one door group. With keepChanges, pending local edits survive
    ''' the merge and the rows named in modifiedIDs are fetched even when the main select skips
    ''' them. Without keepChanges, newer database rows overwrite the cached ones. After merging, the
    ''' method raises events for rows removed from the cache and for rows whose gateway changed.
    ''' </summary>
    Public Overloads Shared Sub Populate( _
    ByVal doorGroupID As Guid, _
    Optional ByVal keepChanges As Boolean = False, _
    Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Returns silently when the database is marked unreachable or no schema can be loaded.
        ' FillSchema is tried only while the cached table still has no columns.
        If DatabaseState.CanConnect AndAlso (table.Columns.Count <> 0 OrElse FillSchema(table)) Then
            ' Clone copies the structure and constraints but no rows. DBTable therefore holds only
            ' what this call fetches, and Rows.Find on it works by the cloned key.
            Dim DBTable As DataTable = ds.Tables(tableName).Clone
            ' The lock covers both setting the parameter and running Fill, because the select
            ' command is shared. Without it, another thread could swap DoorGroup_ID between the
            ' two steps.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@DoorGroup_ID").Value = doorGroupID
                Try
                    ' A failed open is logged, marks the database unreachable for later calls, and
                    ' leaves the cache untouched. A failed Fill is not caught here: the Finally
                    ' closes the connection and the exception reaches the caller.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(DBTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' A deferred query that reruns on every enumeration. Each later use, including the
            ' maximum row version and the lookups in the sorting loop, sees the cached table as it
            ' stands at that moment.
            Dim rowsInMem = From rows In ds.Tables(tableName) _
            Where rows.RowState <> DataRowState.Deleted AndAlso Object.Equals(rows("DoorGroup_ID"), doorGroupID)

            ' The main select skips rows with Deleted set, so edited rows that are soft-deleted in
            ' the database would look gone. Each listed ID missing from DBTable is fetched again
            ' by a query with no Deleted filter. Example: modifiedIDs {A, B} with only A returned
            ' builds the list 'B', and the second query adds B to DBTable.
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim IDs As New Text.StringBuilder
                For Each id As Guid In modifiedIDs
                    If DBTable.Rows.Find(id) Is Nothing Then IDs.Append(String.Format("'{0}',", id.ToString))
                Next
                If IDs.Length > 0 Then
                    ' Drops the trailing comma, so 'a','b', becomes 'a','b'.
                    IDs.Remove(IDs.Length - 1, 1)
                    ' A separate connection and adapter are used, so this query runs outside the
                    ' lock on the shared select command.
                    Using connection As DbConnection = GetNewConnection(), _
                    updateAdapter As DbDataAdapter = GetNewDataAdapter( _
                    "SELECT * FROM " & tableName & " WHERE DoorGroup_ID = '" & doorGroupID.ToString & "' AND ID IN (" & IDs.ToString & ")", _
                    connection, CommandTimeout)
                        Try
                            ' On a failed open the method returns before any cached row has been
                            ' removed or merged.
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        ' Fill appends to the rows DBTable already holds. The IDs were chosen
                        ' because they were absent, so no row arrives twice.
                        updateAdapter.Fill(DBTable)
                    End Using
                End If
            End If

            ' ToArray takes a snapshot first because rows are removed from the same table the
            ' query reads. A cached row of this group that DBTable lacks, and that is not a locally
            ' added row, is treated as gone from the database. DoorDeleted is raised before the row is removed.
            SyncLock ds.Tables(tableName)
            For Each row As DataRow In rowsInMem.ToArray()
                ' The Added check keeps locally created rows, and it also guards the Original
                ' lookup on the next line, since an added row has no Original version.
                If DBTable.Rows.Find(row("ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
                    RaiseEvent DoorDeleted(row("ID", DataRowVersion.Original))
                    ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
            End SyncLock
            Dim newRows As New List(Of DataRow)
            ' Pairs each cached row of table with the fetched row that has the same ID, and keeps
            ' the pair when their Gateway_ID values differ, with DBNull counted as Guid.Empty.
            ' Example: cached DBNull against fetched gateway X differs, so the row is kept; DBNull
            ' on both sides gives Empty = Empty and the row is skipped. The pairs are collected
            ' before the merge, while the old cached value can still be compared.
            For Each newRow In (From row In table Where row.RowState <> DataRowState.Deleted Join DBTableRow In DBTable _
            On row("ID") Equals DBTableRow("ID") _
            Where If(IsDBNull(row("Gateway_ID")), Guid.Empty, row("Gateway_ID")) <> If(IsDBNull(DBTableRow("Gateway_ID")), Guid.Empty, DBTableRow("Gateway_ID")) _
            Select row)
                newRows.Add(newRow)
            Next

            Dim modifiedRows As IEnumerable(Of Object) = Nothing

            ' Evaluated after the removals, so only rows still cached count toward the maximum.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsInMem)
            ' Keeps fetched rows whose RowVersion is above the highest cached one. Example: a
            ' cached maximum of 500 with fetched versions 480, 520 and 610 keeps 520 and 610, and
            ' the row at 480 is left as cached.
            Dim unmodifiedRows As New List(Of DataRow)(From row In DBTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
            Dim rowsToAdd As DataTable = ds.Tables(tableName).Clone
            Dim rowsToMerge As DataTable = ds.Tables(tableName).Clone
            ' Sorts the kept rows into two tables. IDs that are not cached go to rowsToAdd. With
            ' keepChanges, a row whose cached copy is Unchanged goes to rowsToMerge. Every other
            ' row, including cached rows with pending edits, also goes to rowsToAdd.
            For Each row As DataRow In unmodifiedRows.ToArray
                Dim ID As Object = row("ID")
                Dim oldRow As DataRow = rowsInMem.FirstOrDefault(Function(x) Object.Equals(x("ID"), ID))
                If oldRow Is Nothing Then
                    rowsToAdd.ImportRow(row)
                    unmodifiedRows.Remove(row)
                ElseIf keepChanges AndAlso oldRow.RowState = DataRowState.Unchanged Then
                    rowsToMerge.ImportRow(row)
                Else
                    rowsToAdd.ImportRow(row)
                End If
            Next
            SyncLock ds.Tables(tableName)
                ' rowsToMerge is merged with preserveChanges False, so its database values replace
                ' the cached ones outright. rowsToAdd is merged with preserveChanges equal to
                ' keepChanges. When that is True, ADO.NET keeps a modified row's current values
                ' and replaces only its Original ones, so local edits remain pending.
                If rowsToMerge.Rows.Count > 0 Then ds.Tables(tableName).Merge(rowsToMerge, False, MissingSchemaAction.Ignore)
                If rowsToAdd.Rows.Count > 0 Then ds.Tables(tableName).Merge(rowsToAdd, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' A row named in modifiedIDs that arrived with Deleted set is switched back to
                ' False in the cache, and that assignment marks an Unchanged row as Modified.
                ' Because And does not short-circuit, both tests run for every row that is not
                ' deleted.
                modifiedRows = From row In ds.Tables(tableName).Rows Where DirectCast(row, DataRow).RowState <> DataRowState.Deleted AndAlso (row("Deleted") = True And modifiedIDs.Contains(row("ID")))
                For Each row In modifiedRows
                    row("Deleted") = False
                Next
            End If

            ' Raised only after both merges and the Deleted reset have finished.
            For Each row In newRows
                RaiseEvent GatewayChanged(row)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the unassigned doors for a principal's session. It fetches the current list,
    ''' removes cached rows the database no longer returns unless they were added locally, and then
    ''' merges the fetched rows. Unlike Populate, a failed Fill is logged and ends the call instead
    ''' of reaching the caller.
    ''' </summary>
    Friend Overloads Shared Sub PopulateUnassignedEPlexDoors( _
    ByVal principal As Valvivio.ValvivioPrincipal, Optional ByVal keepChanges As Boolean = False)
        If DatabaseState.CanConnect AndAlso (unassignedTable.Columns.Count <> 0 OrElse FillSchema(unassignedTable, tableName)) Then
            Dim DBTable As DataTable = unassignedTable.Clone
            ' As in Populate, the principal and session are written to the shared command inside
            ' the same lock as Fill, so concurrent callers cannot mix their values.
            SyncLock unassignedEPlexDoorsDataAdapter.SelectCommand
                unassignedEPlexDoorsDataAdapter.SelectCommand.Parameters("@Principal_ID").Value = principal.ID
                unassignedEPlexDoorsDataAdapter.SelectCommand.Parameters("@Session_ID").Value = principal.SessionID
                ' OpenConnection signals failure by returning False, and the call then ends with
                ' the cache untouched.
                If OpenConnection(unassignedEPlexDoorsDataAdapter.SelectCommand.Connection) Then
                    Try
                        ' On a Fill error, the Finally closes the connection before the method
                        ' exits, and nothing in the cache has changed yet.
                        unassignedEPlexDoorsDataAdapter.Fill(DBTable)
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        Exit Sub
                    Finally
                        unassignedEPlexDoorsDataAdapter.SelectCommand.Connection.Close()
                    End Try
                Else
                    Exit Sub
                End If
            End SyncLock
            Dim memTable As EnumerableRowCollection(Of DataRow) = unassignedTable.AsEnumerable()

            ' ToArray takes a snapshot before any removal. Each cached row missing from the fetch,
            ' unless added locally, raises DoorRemoved with its original ID and is then removed
            ' under the table lock. And does not short-circuit, but the Original lookup stays
            ' inside the If, so added rows never reach it.
            For Each row As DataRow In memTable.ToArray()
                If DBTable.Rows.Find(row("ID")) Is Nothing And Not row.RowState = DataRowState.Added Then
                    RaiseEvent DoorRemoved(row("ID", DataRowVersion.Original))
                    SyncLock unassignedTable
                        unassignedTable.Rows.Remove(row)
                    End SyncLock
                End If
            Next

            SyncLock unassignedTable
                ' A plain Merge keeps no local edits: fetched values replace cached values for
                ' matching keys, and new keys are appended.
                unassignedTable.Merge(DBTable)
            End SyncLock
        End If
    End Sub

    Public Shared Function GetMaxRowVersion(ByVal doorGroupID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "DoorGroup_ID", doorGroupID)
    End Function

    Public Shared Function GetUnassignedMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(unassignedTableName)
    End Function

    ''' <summary>
    ''' Refreshes the group with keepChanges False, then returns wrappers over the cached rows of
    ''' that group, ordered by Number. The query is deferred, so each enumeration builds new
    ''' Valvivio.EPlexDoor objects from whatever the cache holds at that moment.
    ''' </summary>
    Public Shared Function GetEPlexDoors(ByVal doorGroup As Valvivio.DoorGroup) As IEnumerable(Of Valvivio.EPlexDoor)
        Populate(doorGroup.ID)
        Dim temp = (From row In ds.Tables(tableName).Rows() _
        Where CType(row("DoorGroup_ID"), Guid) = doorGroup.ID _
        Select New Valvivio.EPlexDoor(row, doorGroup))

        Return temp.OrderBy(Function(d) d.Number)
    End Function

    ''' <summary>
    ''' Each cached unassigned row is paired with the door group found by scanning every site of KP.
    ''' First throws InvalidOperationException when none of the principal's sites holds that group.
    ''' As in GetEPlexDoors, the wrappers are rebuilt on each enumeration.
    ''' </summary>
    Public Shared Function GetUnassignedEPlexDoors(ByVal KP As Valvivio.ValvivioPrincipal) As IEnumerable(Of Valvivio.EPlexDoor)
        PopulateUnassignedEPlexDoors(KP)
        Dim temp = From row In ds.Tables(unassignedTableName).Rows() _
            Select New Valvivio.EPlexDoor(row, _
                                 (From s In KP.Sites _
                                  From d In s.DoorGroups _
                                  Where Object.Equals(d.ID, row("DoorGroup_ID")) _
                                  Select d).First _
            )
        Return temp.OrderBy(Function(d) d.Number)
    End Function

    Public Overloads Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' The principal ID is stored on the shared delete command, and the row is only marked for
    ''' deletion here. The value sent later is the one set by the most recent Delete call.
    ''' Thread.CurrentPrincipal must be a ValvivioPrincipal, or CType throws.
    ''' </summary>
    Public Overloads Shared Sub Delete(ByVal row As DataRow)
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Both Save overloads pass the shared adapter, so the insert, update and delete commands built
    ''' in CreateEPlexDoorDataAdapter decide what is sent.
    ''' </summary>
    Public Overloads Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Overloads Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Overloads Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Overloads Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Overloads Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Returns String.Empty in three cases: the database is marked unreachable, the open fails
    ''' (which also marks it unreachable), or no door has the ID. Errors from ExecuteReader are not
    ''' caught.
    ''' </summary>
    Public Overloads Shared Function GetEplexDoorName(ByVal id As Guid) As String
        Dim DoorName As String = String.Empty
        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection, _
            command As DbCommand = connection.CreateCommand()
                command.CommandText = "SELECT [Name] FROM EPlexDoor WHERE ID = @ID"
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))

                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return String.Empty
                End Try

                Using DbReader As DbDataReader = command.ExecuteReader()
                    If DbReader.Read Then DoorName = CType(DbReader("Name"), String)
                End Using
            End Using
        End If
        Return DoorName
    End Function

    ''' <summary>
    ''' Gets only the name of a DoorZone
    ''' </summary>
    ''' <param name="id">The id of the DoorZone to get the name of.</param>
    ''' <param name="connection">The connection to the server.</param>
    ''' <returns>The name of the DoorZone</returns>
    Public Overloads Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Dim DoorName As String = String.Empty
        ' Uses the caller's connection exactly as given. It neither opens nor closes it, so an
        ' open connection must be passed in. If several rows came back, the last name read would
        ' be returned.
        Using command As DbCommand = GetNewCommand(CommandTimeout)
            command.CommandText = "SELECT [Name] FROM EPlexDoor WHERE ID = @ID"
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Connection = connection

            Using DbReader As DbDataReader = command.ExecuteReader
                If DbReader.HasRows Then
                    While DbReader.Read
                        DoorName = CType(DbReader("Name"), String)
                    End While
                End If
            End Using
        End Using
        Return DoorName
    End Function

    Public Shared Function ZACAvailable(ByVal ZAC As Integer, ByVal door As Valvivio.EPlexDoor) As Boolean
        Dim Available As Boolean = True
        Using connection As DbConnection = GetNewConnection, command As DbCommand = connection.CreateCommand()
            command.CommandText = "SELECT EPlexDoor.ZAC FROM EPlexDoor WITH (NOLOCK) INNER JOIN DoorGroup WITH (NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                                "WHERE EPlexDoor.ZAC = @ZAC AND EPlexDoor.ID != @ID AND EPlexDoor.Deleted = 0 AND EplexDoor.Gateway_ID IS NULL "
            command.Parameters.Add(CreateParameterWithValue("@ZAC", DbDataType.Int, 4, ZAC))
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, door.ID))
            ' door.Parent.Parent must be set, because its ID is read while the parameters are
            ' built, before the Try begins.
            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, door.Parent.Parent.ID))

            Try
                connection.Open()

                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        Available = False
                    End If
                End Using
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            Finally
                connection.Close()
            End Try
        End Using

        Return Available
    End Function

    ''' <summary>
    ''' Forwards only Add actions whose row is already Unchanged. Rows that arrive already accepted
    ''' raise RowChanged, while rows added as new local edits, still in the Added state, do not.
    ''' </summary>
    Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then
            RaiseEvent RowChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same filter to the unassigned table.
    ''' </summary>
    Protected Shared Sub OnUnassignedRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then
            RaiseEvent UnassignedRowChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Returns the names of doors at Site_ID that would pass their credential cap if every
    ''' credential in Credential_IDs received every group in GroupIDs. The whole text runs as one
    ''' batch on one connection, so the # temp tables exist for every statement that follows and are
    ''' dropped at its end.
    ''' </summary>
    Public Shared Function BulkUpdateOverLocks(ByVal Site_ID As Guid, ByVal GroupIDs As List(Of Guid), ByVal Credential_IDs As List(Of Guid)) As List(Of String)

        Dim DoorNames As New List(Of String)
        Dim Query As String

        'Create Temp Tables
        Query = "CREATE TABLE #credentialIDs([ID] [uniqueidentifier] NOT NULL); "
        ' Each GUID is inlined as a quoted literal, one INSERT per ID; Guid.ToString yields only
        ' hex digits and dashes.
        For Each Credential_ID In Credential_IDs
            Query &= String.Format("INSERT INTO #credentialIDs (id) VALUES('{0}'); ", Credential_ID.ToString)
        Next

        Query &= "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "
        For Each Group_ID In GroupIDs
            ' With an empty GroupIDs, the temp table stays empty, AddingToLock matches no door,
            ' and the method returns an empty list.
            Query &= String.Format("INSERT INTO #groupIDs (id) VALUES('{0}'); ", Group_ID.ToString)
        Next

        'Selecting Doors that will be filled with the new credential. 
        Query &= "SELECT InLock.EPlexDoor_ID, InLock.Name, InLock.LockModel " & _
                 "FROM ( " & _
                       "SELECT EPlexDoor.ID AS EPlexDoor_ID, EPlexDoor.Name, EPlexDoor.LockModel, Case WHEN Totals.TCreds IS NULL THEN 0 ELSE Totals.TCreds END PeopleInLock " & _
                       "FROM EPlexDoor " & _
                       "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                       "LEFT JOIN ( " & _
                                  "SELECT COUNT(DISTINCT CSBS.Credential_ID) AS TCreds, EGAL.EPlexDoor_ID " & _
                                  "FROM [CredentialSettingsBySite] csbs " & _
                                  "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " & _
                                  "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " & _
                                  "INNER JOIN [EPlexGroupAccessLevel] EGAL on EGAL.Group_ID = csg.Group_ID " & _
                                  "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                  "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " & _
                                  "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                  "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                  "LEFT JOIN #credentialIDs ON #credentialIDs.ID = CSBS.Credential_ID " & _
                                  " WHERE  EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                                  "AND [Credential].Deleted = 0 AND #credentialIDs.ID IS NULL " & _
                                  "GROUP BY EGAL.EPlexDoor_ID " & _
                                  ") Totals ON Totals.EPlexDoor_ID = EPlexDoor.ID " & _
                        "WHERE EPlexDoor.Deleted = 0 AND DoorGroup.Site_ID = @Site_ID " & _
                        ") AS InLock " & _
                 "INNER JOIN ( " & _
                                "Select EPlexDoor.ID " & _
                                "FROM EPlexGroupAccessLevel EGAL " & _
                                "INNER JOIN EPlexDoor ON EPlexDoor.ID = EGAL.EPlexDoor_ID " & _
                                "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
                                "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
                                "WHERE EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                            ") AS AddingToLock ON AddingToLock.ID = InLock.EPlexDoor_ID " & _
                "WHERE @NumOfCreds + InLock.PeopleInLock > CASE WHEN InLock.LockModel = 24 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END;"

        'Dropping Temp Tables
        Query &= "DROP TABLE #credentialIDs; DROP TABLE #groupIDs; "

        ' The query works per door at the site. InLock counts the distinct credentials that
        ' already reach the door through ePlex groups, leaving out those in #credentialIDs so they
        ' are not counted twice. AddingToLock keeps only doors that the listed groups reach. A
        ' door is returned when @NumOfCreds plus its count exceeds the cap. Example: 2990 plus 10
        ' gives 3000, which is over 2998, so a non-24 model is listed.
        Using Command As DbCommand = GetNewCommand(CommandTimeout)
            Command.CommandText = Query
            Command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            ' Access-level rows whose TimeZone_ID equals this fixed ID are left out of both the
            ' count and the set of reached doors.
            Command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            ' Each credential counts once per door, however many of the groups reach it. With no
            ' credentials this is 0, and only doors already over the cap come back.
            Command.Parameters.Add(CreateParameterWithValue("@NumOfCreds", DbDataType.Int, 4, Credential_IDs.Count))
            ' Doors whose LockModel is 24 are compared against @7900MaxNumOfCreds below instead of
            ' this value.
            Command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, 2998)) '2998 to account for the the system credentials and +1 for the person being placed into a group.
            Command.Parameters.Add(CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, 9998)) 'Same principal applied for the 7900 series.
            Command.Connection = GetNewConnection()
            Try
                ' Errors are not caught. The connection is disposed in Finally, the exception
                ' reaches the caller, and DatabaseState is left as it was.
                Command.Connection.Open()

                Using DbReader As DbDataReader = Command.ExecuteReader
                    If DbReader.HasRows Then
                        While DbReader.Read
                            ' A door reached through several access-level rows of the listed
                            ' groups comes back once per row, so a name can repeat.
                            DoorNames.Add(DbReader("Name"))
                        End While
                    End If
                End Using
            Finally
                Command.Connection.Dispose()
            End Try
        End Using

        Return DoorNames
    End Function

    ''' <summary>
    ''' Determines if any doors will be over their cap when adding a list of groups
    ''' </summary>
    ''' <param name="Site_ID">The Site that it is effecting</param>
    ''' <param name="Groups">The list of Group IDs that you will be check to see if there are any effected doors over their cap.</param>
    ''' <returns>A list of DoorZone Names that the PersonType and groups will be effecting and going over its cap</returns>
    Public Shared Function BlockLoadOverLocks(ByVal Site_ID As Guid, ByVal Groups As List(Of Valvivio.Group), ByVal NumOfCredentials As Integer) As List(Of String)

        ' Runs the same query as BulkUpdateOverLocks, but no credentials are excluded from the
        ' count, because the number of new credentials is supplied directly as NumOfCredentials.
        ' Example: 2900 present plus 99 gives 2999, which is over 2998, so a door that is not
        ' LockModel 24 is named.
        Dim DoorNames As New List(Of String)
        Dim Query As String

        'Create Temp Tables
        Query = "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "
        ' Each group ID is inlined as a quoted literal. With an empty list no door is reached and
        ' the result is empty.
        For Each grp In Groups
            Query &= String.Format("INSERT INTO #groupIDs (id) VALUES('{0}'); ", grp.ID.ToString)
        Next

        'Selecting Doors that will be filled with the new credential. 
        Query &= "SELECT InLock.EPlexDoor_ID, InLock.Name, InLock.LockModel " & _
                 "FROM ( " & _
                       "SELECT EPlexDoor.ID AS EPlexDoor_ID, EPlexDoor.Name, EPlexDoor.LockModel, Case WHEN Totals.TCreds IS NULL THEN 0 ELSE Totals.TCreds END PeopleInLock " & _
                       "FROM EPlexDoor " & _
                       "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                       "LEFT JOIN ( " & _
                                  "SELECT COUNT(DISTINCT CSBS.Credential_ID) AS TCreds, EGAL.EPlexDoor_ID " & _
                                  "FROM [CredentialSettingsBySite] csbs " & _
                                  "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " & _
                                  "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " & _
                                  "INNER JOIN [EPlexGroupAccessLevel] EGAL on EGAL.Group_ID = csg.Group_ID " & _
                                  "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                  "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " & _
                                  "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                  "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                  "WHERE  EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                                  "AND [Credential].Deleted = 0 " & _
                                  "GROUP BY EGAL.EPlexDoor_ID " & _
                                  ") Totals ON Totals.EPlexDoor_ID = EPlexDoor.ID " & _
                        "WHERE EPlexDoor.Deleted = 0 AND DoorGroup.Site_ID = @Site_ID " & _
                        ") AS InLock " & _
                 "INNER JOIN ( " & _
                                "Select EPlexDoor.ID " & _
                                "FROM EPlexGroupAccessLevel EGAL " & _
                                "INNER JOIN EPlexDoor ON EPlexDoor.ID = EGAL.EPlexDoor_ID " & _
                                "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
                                "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
                                "WHERE EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                            ") AS AddingToLock ON AddingToLock.ID = InLock.EPlexDoor_ID " & _
                "WHERE @NumOfCreds + InLock.PeopleInLock > CASE WHEN InLock.LockModel = 24 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END; "

        'Dropping Temp Tables
        Query &= "DROP TABLE #groupIDs; "

        Using Command As DbCommand = GetNewCommand(CommandTimeout)
            Command.CommandText = Query
            Command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            Command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            Command.Parameters.Add(CreateParameterWithValue("@NumOfCreds", DbDataType.Int, 4, NumOfCredentials))
            Command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, 2998)) '2998 to account for the the system credentials and +1 for the person being placed into a group.
            Command.Parameters.Add(CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, 9998)) 'Same principal applied for the 7900 series.
            Command.Connection = GetNewConnection()
            Try
                ' Errors propagate to the caller after the Finally disposes the connection.
                Command.Connection.Open()

                Using DbReader As DbDataReader = Command.ExecuteReader
                    If DbReader.HasRows Then
                        While DbReader.Read
                            DoorNames.Add(DbReader("Name"))
                        End While
                    End If
                End Using
            Finally
                Command.Connection.Dispose()
            End Try
        End Using

        Return DoorNames
    End Function

    ''' <summary>
    ''' Current does not check to see if over group or person type limit.
    ''' And doesn not check to see if the group or persontype is a TA or Securty Level group or PersonType.
    ''' Checks to see if updating the doors up to the point of giving everyone in that group or everyone with that PersonType in that Site will put it over the cap.
    ''' </summary>
    ''' <param name="site">The site that the credential and group is in.</param>
    ''' <param name="credentialID">The id of the credential being push into its group(s) from its personType.</param>
    ''' <param name="groupID">The id of the group that has just been assigned from the person type.</param>
    ''' <returns>Returns true or false if over cap</returns>
    Public Shared Function PushingEPlexDoorOverCap(ByVal site As Valvivio.Site, ByVal credentialID As Guid, ByVal groupID As Guid) As Boolean
        ' The result starts as False and becomes True once the query yields any row; door names
        ' are never read.
        PushingEPlexDoorOverCap = False

        Dim query As String

        'Selecting Doors that will be filled with the new credential minus the credential that ment this for TAs.
        query = "SELECT InLock.EPlexDoor_ID, InLock.Name, InLock.LockModel " & _
                "FROM ( " & _
                      "SELECT EPlexDoor.ID AS EPlexDoor_ID, EPlexDoor.Name, EPlexDoor.LockModel, Case WHEN Totals.TCreds IS NULL THEN 0 ELSE Totals.TCreds END PeopleInLock " & _
                      "FROM EPlexDoor " & _
                      "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                      "LEFT JOIN ( " & _
                                 "SELECT COUNT(DISTINCT CSBS.Credential_ID) AS TCreds, EGAL.EPlexDoor_ID " & _
                                 "FROM [CredentialSettingsBySite] csbs " & _
                                 "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " & _
                                 "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " & _
                                 "INNER JOIN [EPlexGroupAccessLevel] EGAL on EGAL.Group_ID = csg.Group_ID " & _
                                 "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                 "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " & _
                                 "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                 "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                 "WHERE  EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                                 "AND [Credential].Deleted = 0 AND CSBS.Credential_ID != @Credential_ID " & _
                                 "GROUP BY EGAL.EPlexDoor_ID " & _
                                 ") Totals ON Totals.EPlexDoor_ID = EPlexDoor.ID " & _
                        "WHERE EPlexDoor.Deleted = 0 AND DoorGroup.Site_ID = @Site_ID " & _
                        ") AS InLock " & _
                 "INNER JOIN ( " & _
                                "SELECT EPlexDoor.ID " & _
                                "FROM EPlexGroupAccessLevel EGAL " & _
                                "INNER JOIN EPlexDoor ON EPlexDoor.ID = EGAL.EPlexDoor_ID " & _
                                "INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID " & _
                                "WHERE EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID AND EGAL.Group_ID = @Group_ID " & _
                            ") AS AddingToLock ON AddingToLock.ID = InLock.EPlexDoor_ID " & _
                 "WHERE 1 + InLock.PeopleInLock > CASE WHEN InLock.LockModel = 24 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END"

        ' The count leaves out credentialID, so that credential is the 1 in the final comparison
        ' and is not counted twice. Only doors reached through groupID are checked, and no temp
        ' table is needed. Example: 2998 other credentials plus 1 gives 2999, which is over 2998.
        Using Command As DbCommand = GetNewCommand(query, GetNewConnection, CommandTimeout)
            Command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
            Command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
            Command.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, groupID))
            Command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            Command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, 2998)) '2998 to account for the the system credentials and +1 for the person being placed into a group.
            Command.Parameters.Add(CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, 9998)) 'Same principal applied for the 7900 series.
            Try
                ' Errors propagate after the Finally disposes the connection, and DatabaseState is
                ' not touched.
                Command.Connection.Open()

                Using DbReader As DbDataReader = Command.ExecuteReader
                    If DbReader.HasRows Then
                        PushingEPlexDoorOverCap = True
                    End If
                End Using
            Finally
                Command.Connection.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Current does not check to see if over group or person type limit.
    ''' And doesn not check to see if the group or persontype is a TA or Securty Level group or PersonType.
    ''' </summary>
    ''' <param name="site">The site that the credential and group is in.</param>
    ''' <param name="credentialID">The id of the credential being push into its group(s) from its personType.</param>
    ''' <param name="groups">List of groups that have just been assigned from the person type.</param>
    ''' <returns>Returns the names of the doors that would go over their cap</returns>
    ''' <remarks> Checks to see if updating the doors up to the point of giving everyone the PersonType in its group(s) will put it over the cap. </remarks>
    Public Shared Function PushingEPlexDoorOverCap(ByVal site As Valvivio.Site, ByVal credentialID As Guid, ByVal groups As List(Of Valvivio.Group)) As List(Of String)

        ' Works like the single-group overload but draws on a #groupIDs temp table built from
        ' groups, and returns door names instead of a flag. credentialID is left out of the count
        ' and added back as the literal 1.
        Dim DoorNames As New List(Of String)
        Dim Query As String

        'Create Temp Tables
        Query = "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "
        For Each grp In groups
            ' Each group ID is inlined as a quoted literal. An empty list reaches no door and
            ' yields an empty result.
            Query &= String.Format("INSERT INTO #groupIDs (id) VALUES('{0}'); ", grp.ID.ToString)
        Next

        'Selecting Doors that will be filled with the new credential minus the credential that ment this for TAs.
        Query &= "SELECT InLock.EPlexDoor_ID, InLock.Name, InLock.LockModel " & _
                 "FROM ( " & _
                       "SELECT EPlexDoor.ID AS EPlexDoor_ID, EPlexDoor.Name, EPlexDoor.LockModel, Case WHEN Totals.TCreds IS NULL THEN 0 ELSE Totals.TCreds END PeopleInLock " & _
                       "FROM EPlexDoor " & _
                       "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                       "LEFT JOIN ( " & _
                                  "SELECT COUNT(DISTINCT CSBS.Credential_ID) AS TCreds, EGAL.EPlexDoor_ID " & _
                                  "FROM [CredentialSettingsBySite] csbs " & _
                                  "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " & _
                                  "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " & _
                                  "INNER JOIN [EPlexGroupAccessLevel] EGAL on EGAL.Group_ID = csg.Group_ID " & _
                                  "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                  "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " & _
                                  "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                  "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                  "WHERE EGAL.Site_ID = @Site_ID AND csbs.Credential_ID != @Credential_ID AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                                  "AND [Credential].Deleted = 0 " & _
                                  "GROUP BY EGAL.EPlexDoor_ID " & _
                                  ") Totals ON Totals.EPlexDoor_ID = EPlexDoor.ID " & _
                        "WHERE EPlexDoor.Deleted = 0 AND DoorGroup.Site_ID = @Site_ID " & _
                        ") AS InLock " & _
                 "INNER JOIN ( " & _
                                "Select EPlexDoor.ID " & _
                                "FROM EPlexGroupAccessLevel EGAL " & _
                                "INNER JOIN EPlexDoor ON EPlexDoor.ID = EGAL.EPlexDoor_ID " & _
                                "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
                                "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
                                "WHERE EGAL.Site_ID = @Site_ID AND grp.IsEPlex = 1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                            ") AS AddingToLock ON AddingToLock.ID = InLock.EPlexDoor_ID " & _
                "WHERE 1 + InLock.PeopleInLock > CASE WHEN InLock.LockModel = 24 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END; "

        'Dropping Temp Tables
        Query &= "DROP TABLE #groupIDs; "

        Using Command As DbCommand = GetNewCommand(CommandTimeout)
            Command.CommandText = Query
            Command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
            Command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            Command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
            Command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, 2998)) '2998 to account for the the system credentials and +1 for the person being placed into a group.
            Command.Parameters.Add(CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, 9998)) 'Same principal applied for the 7900 series.
            Command.Connection = GetNewConnection()
            Try
                Command.Connection.Open()

                Using DbReader As DbDataReader = Command.ExecuteReader
                    If DbReader.HasRows Then
                        While DbReader.Read
                            ' A name can repeat when several access-level rows of the listed
                            ' groups reach the same door.
                            DoorNames.Add(DbReader("Name"))
                        End While
                    End If
                End Using
            Finally
                Command.Connection.Dispose()
            End Try
        End Using

        Return DoorNames
    End Function

    ''' <summary>
    ''' Checks to see if updating the doors up to the point of giving everyone the PersonType in its group(s) will put it over the cap. 
    ''' </summary>
    ''' <param name="credentialID">The id of the credential being push into its group(s) from its personType.</param>
    ''' <param name="groupNames">List of group names that have just been assigned from the person type.</param>
    ''' <returns>Returns list of the IDs of the sites that are effected.</returns>
    Public Shared Function ADAgentPushingEPlexDoorOverCap(ByVal credentialID As Guid, ByVal groupNames As List(Of String)) As List(Of Guid)
        ' Returns the IDs of sites holding an EPlexDoor that would pass its cap if credentialID
        ' joined the named groups. The check spans every non-deleted site flagged ADAgent rather
        ' than a single site.
        Dim effectedSites As New List(Of Guid)

        Using Command As DbCommand = GetNewCommand(String.Empty, GetNewConnection, CommandTimeout)
            Command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
            Command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            Command.Parameters.Add(CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, 2998)) '2998 to account for the the system credentials and +1 for the person being placed into a group.
            Command.Parameters.Add(CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, 9998)) 'Same principal applied for the 7900 series.

            'Create Temp table and Add Values
            Dim query As String = "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "
            Dim counter As Integer = 0
            Dim groupParamNames As String = String.Empty
            For Each grpName In groupNames
                ' Group names are passed as parameters @Group0, @Group1 and onward rather than as
                ' literals. Example: names A and B build "@Group0,@Group1," and the trailing comma
                ' is removed on the next step.
                Command.Parameters.Add(CreateParameterWithValue(String.Format("@Group{0}", counter), DbDataType.NVarChar, 50, grpName))
                groupParamNames &= String.Format("@Group{0},", counter)
                counter += 1
            Next
            If Not String.IsNullOrWhiteSpace(groupParamNames) Then groupParamNames = groupParamNames.Remove(groupParamNames.Length - 1, 1)
            ' Each name resolves to every group with that name that is linked to a non-deleted
            ' ADAgent site, so one name can add several IDs to #groupIDs.
            query &= String.Format("INSERT INTO #groupIDs (id) SELECT [Group].ID FROM [Group] INNER JOIN [SiteGroups] ON [SiteGroups].Group_ID = [Group].ID " & _
                                   "INNER JOIN [Site] ON [Site].ID = [SiteGroups].Site_ID WHERE [Site].ADAgent = 1 AND [Site].Deleted = 0 AND [Group].Name IN ({0}); ", groupParamNames)

            'Selecting Doors that will be filled with the new credential minus the credential that ment this for TAs.
            query &= "SELECT DISTINCT(InLock.Site_ID) " & _
                     "FROM ( " & _
                           "SELECT EPlexDoor.ID AS EPlexDoor_ID, EPlexDoor.Name, EPlexDoor.LockModel, DoorGroup.Site_ID, Case WHEN Totals.TCreds IS NULL THEN 0 ELSE Totals.TCreds END PeopleInLock " & _
                           "FROM EPlexDoor " & _
                           "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                           "LEFT JOIN ( " & _
                                      "SELECT COUNT(DISTINCT CSBS.Credential_ID) AS TCreds, EGAL.EPlexDoor_ID " & _
                                      "FROM [CredentialSettingsBySite] csbs " & _
                                      "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " & _
                                      "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " & _
                                      "INNER JOIN [EPlexGroupAccessLevel] EGAL on EGAL.Group_ID = csg.Group_ID " & _
                                      "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                                      "INNER JOIN [Site] ON [Site].ID = csbs.Site_ID " & _
                                      "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " & _
                                      "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                                      "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                                      "WHERE [Site].ADAgent = 1 AND [Site].Deleted = 0 AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                                      "AND [Credential].Deleted = 0 AND [Credential].ID != @Credential_ID " & _
                                      "GROUP BY EGAL.EPlexDoor_ID " & _
                                      ") Totals ON Totals.EPlexDoor_ID = EPlexDoor.ID " & _
                            "WHERE EPlexDoor.Deleted = 0 " & _
                            ") AS InLock " & _
                     "INNER JOIN ( " & _
                                    "Select EPlexDoor.ID " & _
                                    "FROM EPlexGroupAccessLevel EGAL " & _
                                    "INNER JOIN EPlexDoor ON EPlexDoor.ID = EGAL.EPlexDoor_ID " & _
                                    "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
                                    "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
                                    "INNER JOIN [Site] ON [Site].ID = EGAL.Site_ID " & _
                                    "WHERE grp.IsEPlex = 1 AND EGAL.TimeZone_ID != @NA_TimeZone_ID AND [Site].ADAgent = 1 AND [Site].Deleted = 0 " & _
                                ") AS AddingToLock ON AddingToLock.ID = InLock.EPlexDoor_ID " & _
                     "WHERE 1 + InLock.PeopleInLock > CASE WHEN InLock.LockModel = 24 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END; "

            'Dropping Temp Tables
            query &= "DROP TABLE #groupIDs; "
            ' The count excludes credentialID, and the outer door filter checks only Deleted, not
            ' a site. DISTINCT returns each affected site once, even when several of its doors are
            ' over the cap.
            Command.CommandText = query
            Try
                ' Errors are not caught. The Finally disposes the connection, and the exception
                ' reaches the caller.
                Command.Connection.Open()

                Using DbReader As DbDataReader = Command.ExecuteReader
                    If DbReader.HasRows Then
                        While DbReader.Read
                            effectedSites.Add(DbReader("Site_ID"))
                        End While
                    End If
                End Using
            Finally
                Command.Connection.Dispose()
            End Try
        End Using

        Return effectedSites
    End Function

    ''' <summary>
    ''' Fills a new table from vMUAccessSchedules, matching the door's Number against DoorID. The
    ''' local table shadows the shared cached field of the same name, so the cache is untouched.
    ''' Fill opens the closed connection itself and closes it again.
    ''' </summary>
    Public Shared Function GetOffLineSchedules(ByVal door As Valvivio.EPlexDoor) As DataTable
        Dim table As New DataTable("vMUAccessSchedules")
        Using command As DbCommand = GetNewCommand("SELECT * FROM vMUAccessSchedules WHERE DoorID = @Door_Number", GetNewConnection, CommandTimeout)
            command.Parameters.Add(CreateParameterWithValue("@Door_Number", DbDataType.Int, 4, door.Number))
            Dim adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
            adapter.Fill(table)
            adapter.Dispose()
        End Using

        Return table
    End Function

    ''' <summary>
    ''' Same pattern as GetOffLineSchedules, reading vMUDoorsHolidayVacation for the door's Number.
    ''' </summary>
    Public Shared Function GetOffLineHolidays(ByVal door As Valvivio.EPlexDoor) As DataTable
        Dim table As New DataTable("vMUDoorsHolidayVacation")
        Using command As DbCommand = GetNewCommand("SELECT * FROM vMUDoorsHolidayVacation WHERE DoorID = @Door_Number", GetNewConnection, CommandTimeout)
            command.Parameters.Add(CreateParameterWithValue("@Door_Number", DbDataType.Int, 4, door.Number))
            Dim adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
            adapter.Fill(table)
            adapter.Dispose()
        End Using

        Return table
    End Function

    ''' <summary>
    ''' Same pattern as GetOffLineSchedules, reading vMUENTDoorUserList for the door's Number.
    ''' </summary>
    Public Shared Function GetOffLineUsers(ByVal door As Valvivio.EPlexDoor) As DataTable
        Dim table As New DataTable("vMUENTDoorUserList")
        Using command As DbCommand = GetNewCommand("SELECT * FROM vMUENTDoorUserList WHERE DoorID = @Door_Number", GetNewConnection, CommandTimeout)
            command.Parameters.Add(CreateParameterWithValue("@Door_Number", DbDataType.Int, 4, door.Number))
            Dim adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
            adapter.Fill(table)
            adapter.Dispose()
        End Using

        Return table
    End Function

    ''' <summary>
    ''' Lists the name and ZAC of each non-deleted door at the site that has no gateway. That is the
    ''' same kind of door ZACAvailable compares against, although that check is not limited to one
    ''' site.
    ''' </summary>
    Public Shared Function GetZACs(ByVal site As Valvivio.Site) As DataTable
        Dim table As New DataTable

        Using command As DbCommand = GetNewCommand("SELECT EPlexDoor.Name, EPlexDoor.ZAC FROM DoorGroup " & _
                                                   "INNER JOIN EPlexDoor ON EPlexDoor.DoorGroup_ID = DoorGroup.ID " & _
                                                   "WHERE EPlexDoor.Deleted = 0 And EPlexDoor.Gateway_ID Is NULL " & _
                                                   "And DoorGroup.Site_ID = @Site_ID", GetNewConnection, CommandTimeout)
            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))

            Dim adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
            adapter.Fill(table)
            adapter.Dispose()
        End Using

        Return table
    End Function

    ''' <summary>
    ''' Finds a non-deleted door by Number and lock model, passing the enum as its integer value.
    ''' TOP 1 with no ORDER BY returns an unspecified match when several rows qualify.
    ''' </summary>
    Public Shared Function GetDoorID(ByVal Number As Integer, ByVal Type As Valvivio.Enums.EPlexLocks) As Guid
        Dim ID As Guid
        Using connection As DbConnection = GetNewConnection, command As DbCommand = connection.CreateCommand()
            command.CommandText = "SELECT TOP 1 ID FROM EPlexDoor WHERE Deleted = 0 AND LockModel = @Model AND Number = @Number"
            command.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, Number))
            command.Parameters.Add(CreateParameterWithValue("@Model", DbDataType.Int, 4, Type))
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                ' Guid.Empty means either no match or a failed open; only a failed open also marks
                ' the database unreachable.
                Return Guid.Empty
            End Try

            Using reader As DbDataReader = command.ExecuteReader
                If reader.Read() Then
                    ID = CType(reader("ID"), Guid)
                    Return ID
                End If
            End Using
        End Using

        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Reports True whenever the answer is unknown, that is when the database is marked unreachable
    ''' or the open fails. Otherwise it returns True only when the stored row with the door's ID has
    ''' a Gateway_ID.
    ''' </summary>
    Public Shared Function IsAssignedToGateway(ByVal door As Valvivio.EPlexDoor) As Boolean
        If DatabaseState.CanConnect Then
            Dim Assigned As Boolean

            Using connection As DbConnection = GetNewConnection, command As DbCommand = connection.CreateCommand()
                command.CommandText = "SELECT TOP 1 ID FROM EPlexDoor WHERE ID = @ID AND Gateway_ID IS NOT NULL"
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, door.ID))

                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return True
                End Try

                Using reader As DbDataReader = command.ExecuteReader
                    Assigned = reader.HasRows
                End Using
            End Using

            Return Assigned
        End If
        Return True
    End Function

End Class
End Namespace
