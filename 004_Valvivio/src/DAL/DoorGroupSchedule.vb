' Keeps door-group schedule rows in a shared in-memory table, keyed by door group ID and time zone
' ID, in step with the DoorGroupSchedules database table through one shared data adapter. Populate
' reads one door group's rows into a clone of the table and reconciles them with rows already
' held, optionally keeping local edits. It then merges the result and raises
' DoorGroupScheduleChanged for rows it drops or newly finds. GetDoorGroupSchedules refreshes and
' wraps rows as schedule objects, while Create, Add, Delete and Save pass rows on to the shared
' helpers, with Save using this adapter's commands. Shared field initialisers build the adapter
' and table once, and the shared constructor then hooks the table's RowChanged event.
Imports System.Data.Common

Namespace DAL
Friend Class DoorGroupSchedule

    ''' <summary>
    ''' Populate raises this with Delete just before it removes a row from the shared table, and
    ''' with Add after the merge for rows the refresh found new; keepChanges is passed through
    ''' unchanged.
    ''' </summary>
    Public Shared Event DoorGroupScheduleChanged(e As DataRowChangeEventArgs, ByVal keepChanges As Boolean)

#Region " Data Adapter "

    ''' <summary>
    ''' Every caller shares this adapter, and its select command's parameter and connection are
    ''' reused, which is why Populate locks the select command while setting the parameter and
    ''' filling.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateGatewayDataAdapter()

    ''' <summary>
    ''' Each parameter is bound to a source column and a row version, so the adapter takes its
    ''' values from whichever row is being saved rather than from values set here.
    ''' </summary>
    Private Shared Function CreateGatewayDataAdapter() As DbDataAdapter

        ' Create the gateway DataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        ' Create the SELECT command
        Dim command As DbCommand = GetNewCommand(90)
        command.CommandText = "SELECT * FROM DoorGroupSchedules WHERE DoorGroup_ID = @DoorGroup_ID"
        command.Parameters.Add(CreateParameter("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Only the select command gets a connection here; the insert, update and delete commands
        ' get none, so whatever runs them must supply one.
        command.Connection = GetNewConnection()
        adapter.SelectCommand = command

        ' Create the INSERT command
        command = GetNewCommand(90)
        command.CommandText = "InsertDoorGroupSchedule"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameter("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TimeZoneOnMode", Enums.DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PassageMode", Enums.DbDataType.Int, 4, "PassageMode", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = command

        ' Create the UPDATE command
        command = GetNewCommand(90)
        command.CommandText = "UpdateDoorGroupSchedule"
        command.CommandType = CommandType.StoredProcedure
        ' The two key columns pass the row's Original values and the remaining fields pass Current
        ' values, so the procedure receives the key as it was loaded even if the key columns were
        ' edited since.
        command.Parameters.Add(CreateParameter("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TimeZoneOnMode", Enums.DbDataType.Int, 4, "TimeZoneOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@PassageMode", Enums.DbDataType.Int, 4, "PassageMode", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The RowVersion as loaded is passed along, typed as an 8-byte Image parameter.
        command.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = command

        ' Create the DELETE command
        command = GetNewCommand(90)
        ' The first statement deletes only while the stored RowVersion still equals the loaded
        ' one, so a row changed in the database since loading stays put; the second statement
        ' repoints group access level rows for doors in this door group that used the removed time
        ' zone to @NA_TimeZone.
        command.CommandText =
            "DELETE FROM DoorGroupSchedules " +
            "WHERE DoorGroup_ID = @DoorGroup_ID AND TimeZone_ID = @TimeZone_ID " +
            "AND [RowVersion] = @Original_RowVersion; " +
            "UPDATE EPlexGroupAccessLevel SET TimeZone_ID = @NA_TimeZone " +
            "FROM DoorGroup INNER JOIN EPlexDoor ON EPlexDoor.DoorGroup_ID = " +
                "DoorGroup.ID WHERE EPlexGroupAccessLevel.EPlexDoor_ID = " +
                "EPlexDoor.ID AND EPlexGroupAccessLevel.TimeZone_ID = @TimeZone_ID " +
                "AND DoorGroup.ID = @DoorGroup_ID;"
        command.Parameters.Add(CreateParameter("@DoorGroup_ID", Enums.DbDataType.UniqueIdentifier, 16, "DoorGroup_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter carries a fixed value instead of a source column, so every delete uses
        ' the same replacement time zone ID.
        command.Parameters.Add(CreateParameterWithValue("@NA_TimeZone", Enums.DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))

        adapter.DeleteCommand = command

        Return adapter
    End Function

#End Region

    ''' <summary>
    ''' This must stay declared above the table field, because shared field initialisers run in
    ''' declaration order; placed below it, CreateTableAndFillSchema would receive Nothing.
    ''' </summary>
    Private Shared tableName As String = "DoorGroupSchedules"

#Region " Table "

    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region

    ''' <summary>
    ''' The shared constructor runs after the field initialisers, so the table already exists when
    ''' the handler is attached.
    ''' </summary>
    Shared Sub New()
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    ' This method puts the data in the DataSet. <keepChanges> should be:
    ' false when populating a new entity or a new entity collection;
    ' true when refreshing an existing entity or entity collection;
    '   in this case the modifiedIDs parameter is required.
    Public Shared Sub Populate(doorGroup_ID As Guid, Optional ByVal keepChanges As Boolean = False,
                               Optional modifiedIDs As List(Of Guid) = Nothing)

        ' If the database is unreachable, then don't even try
        If Not DatabaseState.CanConnect Then Exit Sub

        ' If we don't yet have a schema, then get one from the database
        If table.Columns.Count() = 0 AndAlso Not FillSchema(table) Then
            ' If the schema cannot be fetched there are no columns or key to fill and search
            ' against, so nothing is loaded.
            Exit Sub
        End If

        ' Create a temporary DataTable; by filling this instead of the
        ' main DataTable we avoid merge problems
        Dim tempTable As DataTable = ds.Tables(tableName).Clone()

        ' Fill the temporary DataTable
        SyncLock theAdapter.SelectCommand
            ' The parameter is set inside the lock so that two concurrent calls cannot swap door
            ' group IDs between setting it and filling.
            theAdapter.SelectCommand.Parameters("@DoorGroup_ID").Value = doorGroup_ID
            ' An open failure is logged and marks the database unreachable, so later calls stop at
            ' the CanConnect check; the shared table is left untouched.
            Try : theAdapter.SelectCommand.Connection.Open() : Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                ' The fill goes into tempTable, cloned from the shared table's schema including
                ' its primary key, which the later Find calls by door group and time zone rely on.
                theAdapter.Fill(tempTable)
            Finally
                ' The connection is closed even when Fill throws; that exception is not caught
                ' here and reaches the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Create a list of the rows in the original that are already
        ' present in the DataSet, to remember which rows were already present
        Dim ids As List(Of DataRow) = New List(Of DataRow)(ds.Tables(tableName).Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.CurrentRows))
        ids.AddRange(ds.Tables(tableName).Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.Deleted))

        SyncLock ds.Tables(tableName)
        ' Local pending work is carried into the fresh data only with keepChanges and a non-empty
        ' modifiedIDs list; otherwise database values win at the merge.
        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            'Take Changes out
            Dim changes As List(Of DataRow) = New List(Of DataRow)
            ' GetChanges returns copies in a separate table, or Nothing when nothing is pending,
            ' so the rows in changes are not the shared rows themselves.
            Dim changesTable As DataTable = ds.Tables(tableName).GetChanges()
            If Not changesTable Is Nothing Then
                changes.AddRange(changesTable.Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID)))
                changes.AddRange(changesTable.Select(String.Format("DoorGroup_ID='{0}'", doorGroup_ID), Nothing, DataViewRowState.Deleted))
            End If
            'Merge in 2 Phases

            For Each Row As DataRow In changes

                'Phase 1 - Merge Changes into temp Table
                Dim rowVersion As DataRowVersion = If((Row.RowState = DataRowState.Deleted Or Row.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
                ' Modified and deleted rows are looked up by their Original key, since a deleted
                ' row has no Current version and a modified key may differ; added rows have only a
                ' Current version.
                Dim tempRow As DataRow = tempTable.Rows.Find(New Object() {
                        Row("DoorGroup_ID", rowVersion),
                        Row("TimeZone_ID", rowVersion)})

                If tempRow Is Nothing Then
                    If Row.RowState <> DataRowState.Added And Row.RowState <> DataRowState.Deleted Then
                        'The Change is a modification or unchanged
                        '   but does not exist in the Refreshed Temp Table

                        'Find Original which was modified/deleted and
                        'insert into temp table with current values, reject field changes
                        'then state it as added. The merge will then decide what to
                        'do with it as with the AddNew function
                        Dim foundRow = ds.Tables(tableName).Rows.Find(New Object() {
                        Row("DoorGroup_ID", rowVersion),
                        Row("TimeZone_ID", rowVersion)})
                        If foundRow IsNot Nothing Then
                            ' This row is never added to the table; it only holds the edited
                            ' values while foundRow is reset.
                            Dim newRow = ds.Tables(tableName).NewRow
                            For Each column As DataColumn In ds.Tables(tableName).Columns
                                If Not column.ReadOnly Then
                                    newRow(column.ColumnName) = foundRow(column.ColumnName)
                                End If
                            Next 'copy changed records back to the original table
                            ' RejectChanges comes first because SetAdded throws unless the row is
                            ' Unchanged; the saved edits are then written back, leaving an Added
                            ' row that carries the user's values.
                            foundRow.RejectChanges()
                            foundRow.SetAdded()
                            For Each column As DataColumn In ds.Tables(tableName).Columns
                                If Not column.ReadOnly Then
                                    foundRow(column.ColumnName) = newRow(column.ColumnName)
                                End If
                            Next
                        End If
                    ElseIf Row.RowState = DataRowState.Deleted Then
                        ' A locally deleted row that is already gone from the database has nothing
                        ' left to delete, so its local copy is found in the snapshot and removed
                        ' outright.
                        Dim deletedKeys As Object() = New Object() {Row("DoorGroup_ID", rowVersion), Row("TimeZone_ID", rowVersion)}
                        Dim mainRow As DataRow = ids.FirstOrDefault(Function(x As DataRow) x.RowState = DataRowState.Deleted AndAlso
                                                     Object.Equals(x("DoorGroup_ID", DataRowVersion.Original), deletedKeys(0)) AndAlso
                                                     Object.Equals(x("TimeZone_ID", DataRowVersion.Original), deletedKeys(1)))
                        If mainRow IsNot Nothing Then
                            RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(mainRow, DataRowAction.Delete), keepChanges)
                            ' Remove detaches the row, so the second loop below skips it through
                            ' its Detached check.
                            ds.Tables(tableName).Rows.Remove(mainRow)
                        End If
                    End If
                Else
                    ' When the row exists on both sides, local values are copied onto the fresh
                    ' row so the merge keeps them; deleted rows copy nothing, and their delete is
                    ' reapplied after the merge.
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        If Not column.ReadOnly AndAlso Row.RowState <> DataRowState.Deleted Then
                            tempRow(column.ColumnName) = Row(column.ColumnName)
                        End If
                    Next
                End If
            Next
        End If
        ' The second pass runs whether or not keepChanges is set, over every row remembered in the
        ' snapshot.
        For Each Row As DataRow In ids.ToArray
            If Row.RowState <> DataRowState.Detached Then
                Dim rowVersion As DataRowVersion = If((Row.RowState = DataRowState.Deleted Or Row.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
                Dim tempRow As DataRow = tempTable.Rows.Find(New Object() {
                        Row("DoorGroup_ID", rowVersion),
                        Row("TimeZone_ID", rowVersion)})

                ' Example: a row loaded earlier and unchanged locally, then deleted in the
                ' database elsewhere, is absent from tempTable, so it is announced as a Delete and
                ' removed from the shared table.
                If tempRow Is Nothing And Not Row.RowState = DataRowState.Added Then
                    'If the the Existing Record (row) exists in the Database but not in 
                    '   Table.  means that it is no longer valid or within the 
                    '   Primary Parents selection and should be removed
                    If keepChanges AndAlso modifiedIDs.Contains(Row("TimeZone_ID", rowVersion)) AndAlso Row.RowState = DataRowState.Unchanged Then
                        Dim foundRow = ds.Tables(tableName).Rows.Find(New Object() {
                        Row("DoorGroup_ID", rowVersion),
                        Row("TimeZone_ID", rowVersion)})
                        If foundRow IsNot Nothing Then
                            foundRow.SetAdded()
                        End If
                    Else
                        RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(Row, DataRowAction.Delete), keepChanges)
                        ds.Tables(tableName).Rows.Remove(Row)
                    End If
                ElseIf Not tempRow Is Nothing Then
                    If keepChanges Then
                        'The row exists in both the updated version (tempRow)
                        '    and the original version(row)
                        If modifiedIDs.Contains(Row("TimeZone_ID", rowVersion)) Then
                            For Each column As DataColumn In ds.Tables(tableName).Columns

                                If Not column.ReadOnly AndAlso
                                   ColumnWasChanged(Row, column) Then
                                    tempRow(column.ColumnName) = Row(column.ColumnName)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
        End SyncLock
        ' Fresh rows with no live match in the snapshot are new here; their time zone IDs are kept
        ' so that Add events can be raised after the merge, once the rows exist in the shared
        ' table.
        Dim rowsToSignalAsAdded As List(Of Guid) = New List(Of Guid)
        For Each Row In tempTable.Rows
            Dim rowDoorGroupID = Row("DoorGroup_ID")
            Dim rowTimeZoneID = Row("TimeZone_ID")
            Dim matchingRow = ids.FirstOrDefault(Function(x As DataRow)
                                                     ' The same rule applies as in the passes above:
                                                     ' deleted and modified snapshot rows are compared by
                                                     ' their Original key, and detached rows never match.
                                                     Dim rowVersion As DataRowVersion = If((x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Current)
                                                     Return x.RowState <> DataRowState.Detached AndAlso
                                                         (Object.Equals(x("DoorGroup_ID", rowVersion), rowDoorGroupID) And Object.Equals(x("TimeZone_ID", rowVersion), rowTimeZoneID))
                                                 End Function)
            If matchingRow Is Nothing Then
                rowsToSignalAsAdded.Add(rowTimeZoneID)
            End If
        Next

        ' Local deletes of rows still in the database, kept when changes are kept.
        Dim keptDeletes As List(Of DataRow) = ids.Where(Function(x As DataRow) keepChanges AndAlso x.RowState = DataRowState.Deleted).ToList()

        ' Now merge the row(s) into the main DataSet.
        SyncLock ds.Tables(tableName)
            ' Rows are matched by primary key; with preserveChanges False the fresh values replace
            ' existing ones, and columns missing from the shared table are dropped.
            ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
            ' The merge brings a locally deleted row back, so it is deleted again, now against
            ' the fresh database values.
            For Each keptDelete As DataRow In keptDeletes
                ' The check skips rows that the merge left in the Deleted state, since deleting
                ' them again would throw.
                If keptDelete.RowState <> DataRowState.Deleted Then keptDelete.Delete()
            Next
        End SyncLock

        For Each timeZoneID As Guid In rowsToSignalAsAdded
            ' The lookup uses the method's doorGroup_ID and the remembered time zone, both of
            ' which the merge has just brought into the shared table.
            RaiseEvent DoorGroupScheduleChanged(New DataRowChangeEventArgs(ds.Tables(tableName).Rows.Find(New Object() {doorGroup_ID, timeZoneID}), DataRowAction.Add), keepChanges)
        Next

    End Sub

    ''' <summary>
    ''' This always refreshes from the database first without keeping changes, then returns the
    ''' group's non-deleted rows as schedule objects ordered by time zone name; the query is
    ''' deferred, so the rows are read when the result is enumerated.
    ''' </summary>
    Public Shared Function GetDoorGroupSchedules(dg As Valvivio.DoorGroup) As IEnumerable(Of Valvivio.DoorGroupSchedule)
        Call Populate(dg.ID)

        ' With no schema the table cannot be queried, so an empty sequence is returned instead.
        If table.Columns.Count() = 0 Then Return Enumerable.Empty(Of Valvivio.DoorGroupSchedule)()

        Return From row In ds.Tables(tableName)
               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("DoorGroup_ID"), dg.ID)
               Select schedule = New Valvivio.DoorGroupSchedule(row, dg)
               Order By schedule.TimeZone.Name

    End Function

    Public Shared Function Create(ByVal DoorGroup_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow

        Dim newRow As DataRow = CreateRow(tableName, "DoorGroup_ID", DoorGroup_ID, "TimeZone_ID", TimeZone_ID)

        ' Defaults are applied only when CreateRow returns a row; a Nothing result is passed
        ' straight back to the caller.
        If Not newRow Is Nothing Then
            newRow("TimeZoneOnMode") = Enums.EPlexTimeZoneMode.CardOnly
            newRow("PassageMode") = Enums.PassageMode.None
            newRow("SecurityLevel") = 0
            ' The thread's CurrentPrincipal must be a ValvivioPrincipal, or this line throws.
            newRow("LastUpdateBy") = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            ' Local Now is converted before storing, so LastUpdate holds a UTC time.
            newRow("LastUpdate") = ConvertDateToUTCDate(Now)
        End If

        Return newRow

    End Function

    Public Shared Sub Delete(ByVal row As DataRow)

        DeleteRow(row)

    End Sub

    Public Shared Sub Add(ByVal row As DataRow)

        AddRow(row, tableName)

    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        ' The shared adapter is passed in, so the row is written by the insert, update and delete
        ' commands built at the top of this class, inside the caller's transaction.
        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Function GetMaxRowVersion() As Long

        Return Common.GetMaxRowVersion(tableName)

    End Function

    Public Shared Function Find(ByVal DoorGroup_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow

        ' The lookup reads only the in-memory table, by door group and time zone, and returns
        ' Nothing for a row that has not been loaded; it never queries the database.
        Return ds.Tables(tableName).Rows.Find(New Object() {DoorGroup_ID, TimeZone_ID})

    End Function

    Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)

        ' An Add that leaves the row Unchanged is one accepted at once, unlike a row added locally
        ' and still pending a save.
        Dim RowChangeBasedOnUser As Boolean = ((e.Action = DataRowAction.Add) And (e.Row.RowState = DataRowState.Unchanged))

    End Sub

End Class
End Namespace
