' Keeps a cached table of global optional fields in step with the database and raises shared
' events when rows appear, vanish, or vanish while being edited locally. One shared data adapter
' is built when the class initializes and supplies the select query and the insert, update and
' delete procedures that the Save overloads pass to Common.Save. Populate fills a clone of the
' cached table, matches rows by ID to find deletions, and uses row versions to pick new or changed
' rows before merging them back under a lock on the cached table. GetOptionalFields calls Populate
' first, so every read goes to the database.
Imports System.Data.Common

Namespace DAL
Class CommonOptionalField
    Shared Event OptionalFieldDeleted(ByVal id As Guid, ByVal e As EventArgs)
    Shared Event OptionalFieldAdded(ByVal id As DataRow, ByVal e As EventArgs)
    Shared Event ModifiedOptionalFieldRemoved(ByVal row As DataRow)

    ''' <summary>
    ''' Built once, during shared initialization; only the select command receives a connection
    ''' here.
    ''' </summary>
    Shared theAdapter As System.Data.common.DbDataAdapter = CreateOptionalFieldDataAdapter()
    Private Shared tableName As String = "CommonOptionalField"
    ''' <summary>
    ''' Shared fields initialize in declaration order, so tableName must stay above this line or it
    ''' would still be Nothing when used.
    ''' </summary>
    Shared table As DataTable = CreateTableAndFillSchema(tableName, "OptionalField")
        
    Private Shared Function CreateOptionalFieldDataAdapter() As System.Data.common.DbDataAdapter
        Dim aAdapter As System.Data.Common.DbDataAdapter = GetNewDataAdapter()

        Dim selectCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        selectCmd.CommandText = "SELECT * FROM OptionalField Where IsGlobal=1 ORDER BY Name"
        selectCmd.Connection = GetNewConnection()
        aAdapter.SelectCommand = selectCmd

        Dim InsertCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        InsertCmd.CommandText = "InsertOptionalField"
        InsertCmd.CommandType = CommandType.StoredProcedure
        InsertCmd.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        aAdapter.InsertCommand = InsertCmd

        Dim UpdateCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        UpdateCmd.CommandText = "UpdateOptionalField"
        UpdateCmd.CommandType = CommandType.StoredProcedure
        UpdateCmd.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The original ID and RowVersion identify the row as it was loaded, not as edited, so the
        ' procedure sees the values the client last read.
        UpdateCmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCmd.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        aAdapter.UpdateCommand = UpdateCmd

        Dim deleteCmd As System.Data.Common.DbCommand = GetNewCommand(90)
        deleteCmd.CommandText = "sp_deleteOptionalField"
        deleteCmd.CommandType = CommandType.StoredProcedure
        ' Deleted rows have no Current version in ADO.NET, so the key is read from the Original
        ' version.
        deleteCmd.Parameters.Add(CreateParameter("@optFieldID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        aAdapter.DeleteCommand = deleteCmd

        Return aAdapter
    End Function
    ''' <summary>
    ''' With keepChanges set, rows whose IDs are in modifiedIDs are treated as locally edited: their
    ''' removal is reported, and newer database values do not overwrite their current values.
    ''' </summary>
    Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        'Verify that the database connection is valid
        If DbExtensions.DatabaseState.CanConnect Then
            'Fill a temporary table (based on the main table) with data
            If table.Columns.Count = 0 Then
                ' If the schema cannot be loaded there is nothing to compare against, so the
                ' refresh is skipped.
                If FillSchema(table, "OptionalField") = False Then Exit Sub
            End If
            ' Clone copies the schema and primary key but no rows, which lets theTable.Rows.Find
            ' look up rows by ID.
            Dim theTable As DataTable = ds.Tables(tableName).Clone
            ' The adapter and its connection are shared, so concurrent refreshes are serialized
            ' here.
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' Clearing CanConnect makes later calls skip the refresh entirely.
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(theTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Search for rows that were removed from the database
            Dim allCurrent = (From r In ds.Tables(tableName) Select r Where Not r.RowState = DataRowState.Deleted)
            'Search for rows that were modified on the client
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                ' allCurrent is a deferred query, so ToArray takes a snapshot before events run.
                For Each modifiedRow In (From r In allCurrent Where modifiedIDs.Contains(CType(r("ID"), Guid))).ToArray
                    ' A locally edited row missing from the fresh data is copied into a new
                    ' detached row, edits included, so a handler can decide whether to re-create
                    ' it.
                    If theTable.Rows.Find(modifiedRow("ID")) Is Nothing Then
                        'This modified row no longer exists
                        'Import the old data with the local editing done by the user
                        Dim originalRow As DataRow = ds.Tables(tableName).NewRow
                        For Each c In ds.Tables(tableName).Columns
                            originalRow.Item(c) = modifiedRow.Item(c)
                        Next
                        RaiseEvent ModifiedOptionalFieldRemoved(originalRow)
                    End If
                Next
            End If
            ' Rows are removed inside this loop, so the snapshot keeps the enumeration valid.
            For Each currentRow In allCurrent.ToArray
                Dim foundrow = theTable.Rows.Find(currentRow("ID"))
                ' Added rows are skipped because they have not been saved yet and cannot be in the
                ' fetched data.
                If foundrow Is Nothing And currentRow.RowState <> DataRowState.Added Then
                    'This current row no longer exists in the updated data
                    RaiseEvent OptionalFieldDeleted(CType(currentRow("ID"), Guid), New EventArgs)
                    SyncLock ds.Tables(tableName)
                        ' Remove takes the row out of the table rather than marking it Deleted, so
                        ' no delete is sent on a later save.
                        ds.Tables(tableName).Rows.Remove(currentRow)
                    End SyncLock
                End If
            Next

            'Load the rowversion
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(allCurrent)
            'Search for new items in the table
            Dim recentlyAdded As New List(Of DataRow)(From r In theTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
            ' maxRowVersion comes from cached rows that remain after the removals. If that maximum
            ' is 500 and the fetch returns versions 480, 510 and 530, then only the rows at 510
            ' and 530 are treated as new or changed.
            Dim mergeOnly As New List(Of DataRow)

            ' A row with no cached match raises OptionalFieldAdded and stays in recentlyAdded.
            ' When keepChanges is set and the cached match is Unchanged, the row moves to
            ' mergeOnly. Otherwise it stays in recentlyAdded.
            For Each newRow In recentlyAdded.ToArray
                Dim id = newRow("ID")
                Dim EquivRow = allCurrent.FirstOrDefault(Function(x) Object.Equals(x("ID"), id)) 'grab the row from the main table that is the same as the new row in the temp table
                If EquivRow Is Nothing Then
                    RaiseEvent OptionalFieldAdded(newRow, New EventArgs)
                ElseIf keepChanges AndAlso EquivRow.RowState = DataRowState.Unchanged Then
                    mergeOnly.Add(newRow)
                    recentlyAdded.Remove(newRow)
                End If
            Next

            SyncLock ds.Tables(tableName)
                If mergeOnly.Count > 0 Then
                    ' These cached rows have no local edits, so merging with preserveChanges off
                    ' simply overwrites them.
                    ds.Merge(mergeOnly.ToArray, False, MissingSchemaAction.Ignore)
                End If
                ' With preserveChanges on, locally modified rows keep their current values and
                ' take only new original values from the fetch. With it off, the fetched values
                ' replace local edits.
                If recentlyAdded.Count > 0 Then
                    'Update the rowstate of recently added items
                    ds.Merge(recentlyAdded.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End If
    End Sub
    Public Shared Function GetOptionalFields() As IEnumerable(Of OptionalField)
        Populate()
        ' A table without columns means the schema load failed. The query is deferred, so rows are
        ' read only when the result is enumerated.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of OptionalField)()

        Return From row As DataRow In ds.Tables(tableName).Rows Select New OptionalField(row)
    End Function

    Public Shared Function GetCommonOptionalFields() As DataTable
        ' Returns Nothing, not an empty table, when the connection is unavailable or fails to
        ' open, so callers must test for Nothing.
        If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing 'connection not valid
        Dim sqlQuery As String = "SELECT ID, Name FROM OptionalField WHERE IsGlobal = 1 ORDER BY Name"
        Dim theDataTable As New DataTable
        Using aConn As DbConnection = GetNewConnection()
            If Not OpenConnection(aConn) Then Return Nothing
            Using aCmd As DbCommand = GetNewCommand(sqlQuery, aConn, 90)
                Using aAdapter As DbDataAdapter = GetNewDataAdapter(aCmd, 90)
                    aAdapter.Fill(theDataTable)
                End Using
            End Using
        End Using
        Return theDataTable
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function
    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        ' Uses the shared adapter's insert, update and delete procedures inside the caller's
        ' transaction.
        Common.Save(rows, theAdapter, transaction)
    End Sub
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)

    End Sub
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub
    ''' <summary>
    ''' Reads the Original ID, which stays readable on rows already marked Deleted, and raises
    ''' OptionalFieldDeleted once per row.
    ''' </summary>
    Public Shared Sub CleanUpReferences(ByVal rows As DataRow())
        For Each row In rows
            Dim id As Guid = row("ID", DataRowVersion.Original)
            RaiseEvent OptionalFieldDeleted(id, New EventArgs)
        Next
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        ' Rows that already belong to a table are ignored rather than added twice.
        If row.RowState = DataRowState.Detached Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Dim tbl As DataTable = ds.Tables(tableName)
        ' Returns Nothing when the table is absent; Find matches on the primary key and returns
        ' Nothing when no row has that ID.
        If tbl Is Nothing Then Return Nothing
        Return tbl.Rows.Find(ID)
    End Function

End Class
End Namespace
