' Keeps the shared in-memory EmergencyContact table in step with the database, one response
' instruction at a time, and saves local edits back through a single shared data adapter. Populate
' loads the server rows into a scratch table and removes local rows the server no longer has. It
' then merges in server rows whose RowVersion is newer than anything held locally, raising events
' for added, deleted and modified-then-deleted rows. GetEmergencyContacts runs Populate before
' wrapping the rows. Save adds never-attached rows to the table before handing them to the
' adapter. GetDetails is a separate query that reads Details texts straight from the database.
Imports System.Data
Imports System.Data.Common
Imports Valvivio.Enums
Imports System.Security.Cryptography
Imports System.Collections.ObjectModel

Namespace DAL
Friend Class EmergencyContact

    Private Shared tableName As String = "EmergencyContact"
    ''' <summary>
    ''' One adapter is built once and shared by every caller, so its select parameter and connection
    ''' are shared state, which Populate guards with a lock.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Shared fields initialise in declaration order, so tableName must stay above this line or it
    ''' would still be Nothing here.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter = GetNewDataAdapter()
        Dim SelectCommand = GetNewCommand(90)
        Dim InsertCommand = GetNewCommand(90)
        Dim UpdateCommand = GetNewCommand(90)
        Dim DeleteCommand = GetNewCommand(90)

        ' Rows come back sorted by Number, so the scratch table and merged rows keep that order.
        SelectCommand.CommandText = "SELECT * FROM EmergencyContact WHERE ResponseInstruction_ID = @ResponseInstruction_ID ORDER BY Number"
        SelectCommand.Connection = GetNewConnection()
        SelectCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = SelectCommand

        InsertCommand.CommandText = "InsertEmergencyContact"
        InsertCommand.CommandType = CommandType.StoredProcedure
        ' Insert and update parameters read the row's Current values by column name, so the column
        ' names in the table must match these source columns.
        InsertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Details", DbDataType.NVarChar, 255, "Details", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = InsertCommand


        UpdateCommand.CommandText = "UpdateEmergencyContact"
        UpdateCommand.CommandType = CommandType.StoredProcedure
        UpdateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Details", DbDataType.NVarChar, 255, "Details", DataRowVersion.Current, False, ParameterDirection.Input))
        ' These read the Original version, so the update targets the ID and RowVersion the row had
        ' when it was loaded or last accepted.
        UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = UpdateCommand


        ' The delete only matches when RowVersion still equals the loaded value; if another client
        ' changed the row, no row is affected and the adapter treats that as a concurrency
        ' conflict.
        DeleteCommand.CommandText = "DELETE FROM EmergencyContact WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        DeleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        DeleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = DeleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' keepChanges protects local edits during the merge, and modifiedIDs lists the locally edited
    ''' rows whose deletion on the server should be reported.
    ''' </summary>
    Public Shared Sub Populate(ByVal responseInstructionID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Once a failed open has cleared CanConnect, every later call returns here without
        ' touching the table.
        If Not DatabaseState.CanConnect Then Exit Sub

        ' The schema may be empty if an earlier schema fill failed, so it is retried here and the
        ' method gives up if it still fails.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        Dim anyModified As Boolean = keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0

        'create a temporary datatable
        Dim tempTable = ds.Tables(tableName).Clone
        ' The lock covers setting the parameter, opening, filling and closing, because two callers
        ' sharing this command would otherwise overwrite each other's ID or connection state.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            'fill the temporary table with all rows from a server based on the responseInstructionId
            Try
                ' The Finally block closes the connection even when Fill throws, while the
                ' exception itself still propagates.
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        'get all rows in the dataset that have the supplied response instruction id
        Dim rows = ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso Equals(row("ResponseInstruction_ID"), responseInstructionID))

        ' The rows query is lazy, so each use below re-reads the table; rows removed in the next
        ' block are gone from the later max-version and lookup steps.
        If anyModified Then

            'get only rows which have been modified
            Dim deletedRows = rows.Where(Function(row) modifiedIDs.Contains(row("ID"))).ToArray
            ' Each listed row that the server no longer has is copied into a fresh detached row
            ' before the event fires, so handlers keep its values after the block below removes
            ' the original.
            For Each row In deletedRows
                If tempTable.Rows.Find(row("ID")) Is Nothing Then
                    Dim drow = ds.Tables(tableName).NewRow
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        drow(column) = row(column)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(drow)
                End If
            Next
        End If

        SyncLock ds.Tables(tableName)
            ' The snapshot is needed because removing rows while enumerating the lazy query would
            ' change the collection mid-loop.
            Dim deletedRows2 = rows.ToArray
            For Each row In deletedRows2
                'if the row is new then ignore it 
                If tempTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    'if the retrieved server table doesnt contain rows then the row has been deleted
                    RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
                    ' Added rows were skipped above because they exist only locally; Remove drops
                    ' the row outright instead of marking it Deleted, so no DELETE is sent for it
                    ' later.
                    ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
        End SyncLock

        'gets the highest row version of the local rows
        Dim lastRowVersion = Common.GetMaxRowVersion(rows)


        'select all rows from the temp table which have a rowversion greater than the local datatable
        Dim newTableRows = New List(Of DataRow)(From r As DataRow In tempTable
            Where TimestampOperators.Compare(r("RowVersion"), lastRowVersion) > 0)

        'select all rows which havent been modified compared to the server datatable 
        Dim modifiedTableRows = New List(Of DataRow)

        ' Only server rows newer than the highest local RowVersion reach this loop; with a local
        ' maximum of 500 and server rows at 480 and 510, only the 510 row is considered. The list
        ' is copied because the loop removes items from it.
        For Each row In newTableRows.ToArray
            Dim id As Guid = row("ID")
            ' With no local match, the row is announced as added and still merged below. With
            ' keepChanges set, an Unchanged local row is moved to the overwrite list, while a
            ' locally edited row stays in newTableRows.
            Dim dsRow = rows.FirstOrDefault(Function(x) Equals(x("ID"), id))
            If dsRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, New EventArgs)
            ElseIf keepChanges Then
                If dsRow.RowState = DataRowState.Unchanged Then
                    modifiedTableRows.Add(row)
                    newTableRows.Remove(row)
                End If
            End If
        Next
        SyncLock ds.Tables(tableName)
            'merge the rows which havent been modified
            If modifiedTableRows.Count > 0 Then
                ' preserveChanges False lets server values replace unchanged local rows
                ' completely, and Ignore drops any columns the dataset table lacks.
                ds.Merge(modifiedTableRows.ToArray, False, MissingSchemaAction.Ignore)
            End If
            'add the new rows with changes kept
            If newTableRows.Count > 0 Then
                ' With keepChanges True, Merge keeps the local Current values of edited rows and
                ' takes the server values only as their Original version.
                ds.Merge(newTableRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every call refreshes from the server first, without keeping changes. The returned query is
    ''' deferred, so it reads the table when enumerated, not when returned.
    ''' </summary>
    Public Shared Function GetEmergencyContacts(ByVal responseInstruction As Global.Valvivio.ResponseInstruction) As IEnumerable(Of Global.Valvivio.EmergencyContact)

        Populate(responseInstruction.ID, False, Nothing)

        ' An empty schema means the refresh could not load the table, so an empty sequence is
        ' returned instead of querying columns that do not exist.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.EmergencyContact)

        Return From row As DataRow In ds.Tables(tableName)
               Where row.RowState <> DataRowState.Deleted AndAlso CType(row("ResponseInstruction_ID"), Guid) = responseInstruction.ID
               Select New Global.Valvivio.EmergencyContact(row, responseInstruction)

    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Only a row that was never in the table (detached with no Original version) is attached,
        ' so the adapter sees it as Added and runs the insert command.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each r In rows
            If r.RowState = DataRowState.Detached AndAlso Not r.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(r)
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Looks up by primary key and returns Nothing when no row has that ID.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' Delegates the calculation, limited to rows whose ResponseInstruction_ID equals the given ID.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal responseinstructionID As Guid) As Int64

        Return Common.GetMaxRowVersion(tableName, "ResponseInstruction_ID", responseinstructionID)

    End Function

    ''' <summary>
    ''' These events are shared, so handlers listen at class level. All three are raised only from
    ''' Populate.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

    ''' <summary>
    ''' Returns each distinct Details text used by emergency contacts at sites in the principal's
    ''' working sites for the current session, and returns an empty collection when the connection
    ''' cannot be opened.
    ''' </summary>
    Public Shared Function GetDetails(principal As Global.Valvivio.ValvivioPrincipal) As ObservableCollection(Of String)
        Dim sql As String
        Dim x As New ObservableCollection(Of String)

        sql = "SELECT DISTINCT Details " & _
              "FROM EmergencyContact JOIN ResponseInstruction ON ResponseInstruction.ID = EmergencyContact.ResponseInstruction_ID " & _
              "JOIN TransactionSettings ON TransactionSettings.ID = ResponseInstruction.TransactionSettings_ID " & _
              "JOIN ValvivioPrincipalWorkingSites ON ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID " & _
              "WHERE TransactionSettings.Site_ID IN (SELECT Site_ID FROM ValvivioPrincipalWorkingSites " & _
              " WHERE ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID" & _
              " AND ValvivioPrincipalWorkingSites.Session_ID = @SessionID)"

        Using cn = GetNewConnection()
            Using cm = GetNewCommand(sql, cn, 90)
                If Not OpenConnection(cn) Then Return x
                ' Both @PrincipalID references in the query bind to this one parameter.
                cm.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, principal.ID))
                cm.Parameters.Add(CreateParameterWithValue("@SessionID", DbDataType.UniqueIdentifier, principal.SessionID))
                Using dr = cm.ExecuteReader
                    If dr.HasRows Then
                        Do While dr.Read
                            x.Add(CStr(dr("Details")))
                        Loop
                    End If
                End Using
            End Using
        End Using
        Return x
    End Function
End Class
End Namespace
