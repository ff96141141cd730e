' Loads the intrusion users of one panel from the database into a shared dataset table, reconciles
' them with rows already held in memory, and writes changes back through one shared data adapter.
' The adapter is built once for the class and holds four commands: a per-panel select,
' stored-procedure insert and update, and a delete that only sets a Deleted flag.
' GetIntrusionUsers calls Populate first and then wraps the panel's in-memory rows in objects.
' Populate raises UserAdded and UserRemoved while it reconciles. PINExists runs its own query on a
' fresh connection.
Imports System.Data.Common
Imports System.ComponentModel
Imports Valvivio.Enums

Namespace DAL

    ''' <summary>
    ''' Manages the acquisition and updating of data relating to the intrusion users configured on panels.
    ''' </summary>


    Friend Class IntrusionUser

        ''' <summary>
        ''' Names the table inside Common.ds that every member reads and merges into, and the schema
        ''' table below.
        ''' </summary>
        Private Shared tableName As String = "IntrusionUser"
        ''' <summary>
        ''' Shared by every caller, so the select command's parameter and connection are shared
        ''' state; Populate locks on the select command before using them.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateIntrusionUserDataAdapter()

        ''' <summary>
        ''' Populate checks this table's column count and calls FillSchema again when it has no
        ''' columns, returning early if that fails.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Maps each command parameter to a source column and row version, so the adapter can take
        ''' values straight from DataRows when saving.
        ''' </summary>
        Private Shared Function CreateIntrusionUserDataAdapter() As DbDataAdapter

            Dim newAdapter As DbDataAdapter = GetNewDataAdapter()

            Dim selectCommand As DbCommand = GetNewCommand()
            ' Only the insert gets the 90-second timeout; the other commands use whatever
            ' GetNewCommand gives without that argument.
            Dim insertCommand As DbCommand = GetNewCommand(CommandTimeOut:=90)
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            'Select Command
            selectCommand.CommandText = "SELECT * FROM IntrusionUser WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
            ' Only the select command is given a connection in this function.
            selectCommand.Connection = GetNewConnection()
            ' The value is left unset here and assigned per call in Populate before each Fill.
            selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            newAdapter.SelectCommand = selectCommand

            'Insert Command
            insertCommand.CommandText = "InsertIntrusionUser"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' ID is sent from the row's current value, so a new row must already carry its key
            ' when it is saved; RowVersion is not sent on insert.
            insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

            newAdapter.InsertCommand = insertCommand

            'Update Command
            updateCommand.CommandText = "UpdateIntrusionUser"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Description", DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' ID and RowVersion come from the row's Original version, meaning the values as last
            ' loaded or accepted, so edits to the in-memory copy do not change which record the
            ' update targets.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            newAdapter.UpdateCommand = updateCommand

            'Delete Command
            deleteCommand.CommandText = "Update IntrusionUser Set Deleted = 1 WHERE ID = @Original_ID"
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

            newAdapter.DeleteCommand = deleteCommand

            Return newAdapter

        End Function

        ''' <summary>
        ''' Refreshes from the database first, then reads the shared table. Rows for the panel that
        ''' were added in memory and are not yet saved are included; rows marked Deleted are
        ''' excluded.
        ''' </summary>
        Public Shared Function GetIntrusionUsers(ByVal panel As ICU) As ObjectModel.ObservableCollection(Of Global.Valvivio.IntrusionUser)

            Populate(panel.ID)

            ' Object.Equals compares the boxed Guid values by value, not by reference.
            Dim intrusionUsers = From r In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r.Item("Panel_ID"), panel.ID) Select New Global.Valvivio.IntrusionUser(r, panel)
            Return New ObjectModel.ObservableCollection(Of Global.Valvivio.IntrusionUser)(intrusionUsers)

        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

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
        ''' Fetches all non-deleted rows for the panel into a scratch table. In-memory rows missing
        ''' from the result are dropped, unless they were added locally. Fetched rows newer than
        ''' anything held in memory are then merged in, and keepChanges decides whether local edits
        ''' survive.
        ''' </summary>
        Public Shared Sub Populate(ByVal icuID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' When an earlier failure has cleared CanConnect, the method returns without changing
            ' anything in memory.
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 Then If Not FillSchema(table) Then Exit Sub
            ' Clone copies the schema and primary key but no rows, so Rows.Find works on this
            ' table. Despite its name, it receives every fetched row.
            Dim modifiedRows As DataTable = ds.Tables(tableName).Clone
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Panel_ID").Value = icuID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' A failed open marks the database as unreachable, so later calls return
                    ' early. An error during Fill still propagates, but the connection is closed
                    ' first.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(modifiedRows)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' The query is deferred and re-runs on every enumeration. Its use after the removal
            ' loop below therefore sees only the rows that remain.
            Dim existingIntrusionUsers = From r In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r.Item("Panel_ID"), icuID)
            'If we're keeping changes check any modified records. If the modified record has been updated to be valid, add it to the table.
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim modifiedExistingIntrusionUsers = From r In existingIntrusionUsers Where modifiedIDs.Contains(CType(r("ID"), Guid))
                For Each r In modifiedExistingIntrusionUsers.ToArray
                    If modifiedRows.Rows.Find(r.Item("ID")) Is Nothing Then
                        ' The values are copied through NewRow and ItemArray because a DataRow
                        ' cannot belong to two tables.
                        Dim newRow As DataRow = ds.Tables(tableName).NewRow
                        For Each col In ds.Tables(tableName).Columns
                            newRow.Item(col) = r.Item(col)
                        Next
                        modifiedRows.Rows.Add(newRow.ItemArray)
                    End If
                Next
            End If
            For Each r In existingIntrusionUsers.ToArray
                'Delete any existing removed rows that aren't in the returned data, assuming they're not new.
                If modifiedRows.Rows.Find(r.Item("ID")) Is Nothing And r.RowState <> DataRowState.Added Then
                    ' Raised before Remove, so handlers still see the row attached to the table.
                    RaiseEvent UserRemoved(r, New EventArgs)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(r)
                    End SyncLock
                End If
            Next
            ' Only fetched rows newer than the highest RowVersion still held in memory count as
            ' changed. For example, with an in-memory maximum of 1000, fetched rows at 990 and
            ' 1005 leave only 1005 to process.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(existingIntrusionUsers)
            Dim modifiedIntrusionUsers As New List(Of DataRow)(From r In modifiedRows Where TimestampOperators.Compare(r.Item("RowVersion"), maxRowVersion) > 0)
            Dim newRows As DataTable = ds.Tables(tableName).Clone
            Dim modifiedKnownRows As DataTable = ds.Tables(tableName).Clone
            For Each mr In modifiedIntrusionUsers.ToArray
                Dim mrID As Object = mr.Item("ID")
                Dim eir = existingIntrusionUsers.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), mrID))
                ' An ID unknown in memory is a new user: UserAdded fires and the row is queued for
                ' merging.
                If eir Is Nothing Then
                    RaiseEvent UserAdded(mr, New EventArgs)
                    newRows.ImportRow(mr)
                    modifiedIntrusionUsers.Remove(mr)
                ElseIf keepChanges AndAlso eir.RowState = DataRowState.Unchanged Then
                    modifiedKnownRows.ImportRow(mr)
                Else
                    newRows.ImportRow(mr)
                End If
            Next

            ' The merges lock the shared table. Merge matches incoming rows to existing ones by
            ' primary key, which updates known IDs instead of duplicating them.
            SyncLock ds.Tables(tableName)
                If modifiedKnownRows.Rows.Count > 0 Then
                    ds.Tables(tableName).Merge(modifiedKnownRows, False, MissingSchemaAction.Ignore)
                End If
                If newRows.Rows.Count > 0 Then
                    ds.Tables(tableName).Merge(newRows, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock

        End Sub

        Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
        End Function

        ''' <summary>
        ''' The events are Shared, so handlers attach to the class and receive rows from every panel
        ''' that is populated.
        ''' </summary>
        Public Shared Event UserAdded(ByVal row As DataRow, ByVal e As System.EventArgs)
        Public Shared Event UserRemoved(ByVal row As DataRow, ByVal e As System.EventArgs)
        Public Shared Event ModifiedUserRemoved(ByVal row As DataRow, ByVal e As EventArgs)


        ''' <summary>
        ''' The query has no Deleted filter, so a soft-deleted user's PIN also counts as existing.
        ''' False is also returned when the database cannot be reached or the connection fails to
        ''' open.
        ''' </summary>
        Friend Shared Function PINExists(ByVal pin As Integer, ByVal Panel_ID As Guid) As Boolean
            If DatabaseState.CanConnect Then
                Using connection As DbConnection = GetNewConnection(),
                command As DbCommand = GetNewCommand("SELECT * FROM [IntrusionUser] WHERE [PIN] = @PIN AND [Panel_ID] = @Panel_ID ", connection, CommandTimeOut:=90)
                    command.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.Int, 4, pin))
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader
                        ' HasRows only reports whether at least one row matched; no row data is
                        ' read.
                        Return reader.HasRows
                    End Using
                End Using
            End If
            Return False
        End Function

    End Class

End Namespace
