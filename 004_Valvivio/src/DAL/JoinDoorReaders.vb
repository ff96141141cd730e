Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Extensions.Lazy
Imports Base_Class_Library_Extension

Namespace DAL

''' <summary>
''' Data access for the DoorReaders link table. Each row joins one door to one reader, and the
''' primary key is (Door_ID, Reader_ID), in that order.
''' </summary>
Friend Class JoinDoorReaders

    Protected Shared tableName As String = "DoorReaders"

    Private Shared table As DataTable

    Protected Shared doorIDColumnName As String = "Door_ID"
    Protected Shared readerIDColumnName As String = "Reader_ID"
    Protected Shared theAdapter As DbDataAdapter = CreateDoorReadersDataAdapter()
    Friend Shared Event ReaderAssignmentRemoved(doorID As Guid, readerID As Guid)
    Friend Shared Event ReaderAssignmentAdded(doorID As Guid, readerID As Guid)

    Shared Sub New()

        table = CreateTableAndFillSchema(tableName)

    End Sub

    Private Shared Function CreateDoorReadersDataAdapter() As DbDataAdapter
        Dim adp As DbDataAdapter = GetNewDataAdapter()
        Dim SELECT_Command As DbCommand = GetNewCommand(90)
        Dim INSERT_Command As DbCommand = GetNewCommand(90)
        Dim UPDATE_Command As DbCommand = GetNewCommand(90)
        Dim DELETE_Command As DbCommand = GetNewCommand(90)

        SELECT_Command.CommandText = "SELECT * FROM DoorReaders WHERE Door_ID = @Door_ID" ' called SELECT BY parentID
        SELECT_Command.Connection = GetNewConnection()
        SELECT_Command.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adp.SelectCommand = SELECT_Command

        INSERT_Command.CommandText = "InsertDoorReaders"
        INSERT_Command.CommandType = CommandType.StoredProcedure
        INSERT_Command.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        INSERT_Command.Parameters.Add(CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adp.InsertCommand = INSERT_Command

        UPDATE_Command.CommandText = "UpdateDoorReaders"
        UPDATE_Command.CommandType = CommandType.StoredProcedure
        UPDATE_Command.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UPDATE_Command.Parameters.Add(CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The Original values let the stored procedure find the stored row even when the key
        ' columns were edited in memory.
        UPDATE_Command.Parameters.Add(CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UPDATE_Command.Parameters.Add(CreateParameter("@Original_Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adp.UpdateCommand = UPDATE_Command

        ' Deleted rows have no Current version, so the delete can only match on the Original key
        ' values.
        DELETE_Command.CommandText = "DELETE FROM DoorReaders WHERE Door_ID = @Original_Door_ID AND Reader_ID = @Original_Reader_ID"
        DELETE_Command.Parameters.Add(CreateParameter("@Original_Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        DELETE_Command.Parameters.Add(CreateParameter("@Original_Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adp.DeleteCommand = DELETE_Command

        Return adp
    End Function

    ''' <summary>
    ''' Gets the list of Readers for a door from the Data Source and copies it locally in memory.
    ''' </summary>
    ''' <param name="assignedDoor">Contains the Door ID for which Readers will be retrieved.</param>
    ''' <remarks></remarks>
    Public Shared Sub Populate(assignedDoor As Global.Valvivio.Door, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)

        Dim doorID As Guid = assignedDoor.ID

        If DatabaseState.CanConnect = False Then Return
        ' The schema is loaded lazily. If it is still empty and cannot be loaded, the method
        ' returns without reading anything.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the schema and primary key but no rows, so cache.Rows.Find works on the
        ' key.
        Dim cache As DataTable = Common.ds.Tables(tableName).Clone()

        '
        ' Fill memory cache with rows from database that are in database
        SyncLock theAdapter.SelectCommand
            ' The parameter is set inside the lock so that concurrent calls cannot swap each
            ' other's door ID before Fill runs.
            theAdapter.SelectCommand.Parameters("@Door_ID").Value = doorID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString())
                ' Once this is False, both Populate methods return at once on later calls.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(cache)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Get a list of rows that are in the memory table that have not been accepted yet
        Dim unacceptedRowsOnFile = New List(Of DataRow)(table.Select(String.Format("Door_ID = '{0}' ", doorID), Nothing, DataViewRowState.OriginalRows))

        ' Also need to add the rows that are marked as deleted
        unacceptedRowsOnFile.AddRange(table.Select(String.Format("Door_ID = '{0}' ", doorID), Nothing, DataViewRowState.Deleted))

        ' Remove any rows in common.ds.DoorReaders where the in-memory door assignment has changed
        ' and the door assignment in the database has not been accepted yet.
        For Each row As DataRow In unacceptedRowsOnFile.ToArray()
            ' we need to iterate through the rows the table know about.
            ' if the row is not in the cache, then we need to remove it from our in memory table
            Dim rowState As DataRowState = row.RowState
            If rowState = DataRowState.Detached Then Continue For

            ' Deleted rows have no Current version, and Modified rows may have a changed key.
            ' Comparing their Original values matches what the database holds.
            Dim version = If(rowState = DataRowState.Deleted Or rowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            Dim cacheRow = cache.Rows.Find(New Object() {row.Item(doorIDColumnName, version), row(readerIDColumnName, version)})
            ' Added rows are not in the database yet, so a missing cache row does not mean they
            ' were removed.
            If cacheRow Is Nothing And rowState <> DataRowState.Added Then
                Dim eventVersion = If(rowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
                RaiseEvent ReaderAssignmentRemoved(CType(row(doorIDColumnName, eventVersion), Guid), CType(row(readerIDColumnName, eventVersion), Guid))
                SyncLock Common.ds.Tables(tableName)
                    common.ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If

        Next

        ' add database rows to memory if they are not there.  Do not change the ones in memory.
        Dim rowsToAdd = New List(Of DataRow)
        For Each row In cache.Rows
            Dim readerIDValue = row("Reader_ID")
            ' A local row matches on its Original key when Deleted or Modified. This way a link
            ' deleted or re-keyed in memory is not reported again as added.
            Dim mRow = unacceptedRowsOnFile.FirstOrDefault(Function(x)
                                                              Dim version = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                              Return x.RowState <> DataRowState.Detached AndAlso (Object.Equals(x("Door_ID", version), doorID) And Object.Equals(x("Reader_ID", version), readerIDValue))
                                                          End Function)
            If mRow Is Nothing Then
                Dim reader = assignedDoor.Parent.Readers.FirstOrDefault(Function(x) Object.Equals(x.ID, readerIDValue))
                ' With keepChanges, a reader whose AssignedDoor has local history is not reported
                ' as added. A reader not found in the parent's list is still reported.
                If reader Is Nothing OrElse Not (keepChanges And reader._propertyHistory.HasPropertyHistory("AssignedDoor")) Then
                    rowsToAdd.Add(CType(row, DataRow))
                End If
            End If
        Next

        ' Put the cache into memory and replace any rows in common.ds that have been changed.
        SyncLock Common.ds.Tables(tableName)
            ' With preserveChanges False, database values overwrite matching rows by primary key.
            ' Memory rows absent from the cache stay in the table.
            Common.ds.Tables(tableName).Merge(cache, preserveChanges:=False, missingSchemaAction:=MissingSchemaAction.Ignore)
        End SyncLock

        ' Raise events for any added rows
        For Each row In rowsToAdd
            ' The events fire after the merge, so handlers can already find the new rows in the
            ' table.
            RaiseEvent ReaderAssignmentAdded(CType(row(doorIDColumnName), Guid), CType(row(readerIDColumnName), Guid))
        Next
    End Sub

    Public Shared Sub PopulateBasedOnReader(readerID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' When keepChanges and wasModified are both set, nothing is reloaded or raised.
        If keepChanges And wasModified Then Return

        Dim cache As DataTable = Common.ds.Tables(tableName).Clone()
        Dim select_by_FK_query = String.Format("SELECT * FROM {0} WHERE Reader_ID = @Reader_ID", tableName)
        ' Each call uses its own connection and adapter, so no lock is needed around Fill. Using
        ' closes and disposes both.
        Using connection As DbConnection = GetNewConnection(), adapter = GetNewDataAdapter(select_by_FK_query, connection, 90)

            adapter.SelectCommand.Parameters.Add(CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand.Parameters("@Reader_ID").Value = readerID

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return
            End Try

            adapter.Fill(cache)

        End Using

        'Return the records in the table from the server
        Dim rowsOnFile = From row As DataRow In Common.ds.Tables(tableName).Rows.Cast(Of Object)() Where row.RowState <> DataRowState.Deleted AndAlso CType(row(readerIDColumnName), Guid) = readerID

        ' ToArray takes a snapshot first, because rows are removed from the table the query reads.
        For Each row In rowsOnFile.ToArray()
            ' Find uses the Current key values of the local row.
            If row.RowState <> DataRowState.Added AndAlso cache.Rows.Find({row(doorIDColumnName), row(readerIDColumnName)}) Is Nothing Then
                RaiseEvent ReaderAssignmentRemoved(CType(row(doorIDColumnName), Guid), CType(row(readerIDColumnName), Guid))
                SyncLock common.ds.Tables(tableName)
                    common.ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' rowsOnFile is a deferred query, so it is evaluated again here after the removals above.
        ' These are the database rows with no live local row.
        Dim rowsToAdd = New List(Of DataRow)(From dbr In cache.Rows.Cast(Of Object)
                                             Let dbrow = CType(dbr, DataRow)
                                             Where (From r In rowsOnFile
                                                          Where Object.Equals(r(doorIDColumnName), dbrow(doorIDColumnName)) And Object.Equals(r(readerIDColumnName), dbrow(readerIDColumnName))
                                                 ).FirstOrDefault Is Nothing
                                             Select dbrow)

        ' Unlike Populate, these events fire before the merge, so handlers may not yet find the
        ' rows in the table.
        For Each row In rowsToAdd
            RaiseEvent ReaderAssignmentAdded(CType(row(doorIDColumnName), Guid), CType(row(readerIDColumnName), Guid))
        Next

        SyncLock common.ds.Tables(tableName)
            ' keepChanges is passed as preserveChanges. When True, local edits to matching rows
            ' win over database values.
            common.ds.Merge(rowsToAdd.ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    Public Shared Function GetDoorReaders(assignedDoor As Global.Valvivio.Door) As IEnumerable(Of Global.Valvivio.Reader)
        Populate(assignedDoor)
        ' Deleted rows are skipped because their Current values cannot be read.
        Dim readerIDs = From row As DataRow In Common.ds.Tables(tableName).Rows.Cast(Of Object)() Where row.RowState <> DataRowState.Deleted AndAlso CType(row(doorIDColumnName), Guid) = assignedDoor.ID
        ' The result is a deferred query. It is re-evaluated against the table each time it is
        ' enumerated. Linked readers not in the parent's Readers list are left out.
        Dim readers = From reader In assignedDoor.Parent.Readers Join linkRow In readerIDs On reader.ID Equals linkRow(readerIDColumnName)
                     Select reader
        Return readers
    End Function

    ''' <summary>
    ''' Creates a new row for the given Door and Reader.
    ''' </summary>
    ''' <param name="doorID">The ID for the Door to which the Reader will be assigned. 
    ''' It cannot be set to Guid.Empty.</param>
    ''' <returns>The new row created in the in-memory data table.</returns>
    ''' <remarks>Upon exit, the new row remains in the in-memory table. It needs to be
    ''' saved using the Save method.</remarks>
    Public Shared Function Create(doorID As Guid, readerID As Guid) As DataRow
        ' An existing link is returned as is, so the key is never added twice.
        Dim row = Find(doorID, readerID)
        If row Is Nothing Then
            row = ds.Tables(tableName).NewRow
            row(doorIDColumnName) = doorID
            row(readerIDColumnName) = readerID
            table.Rows.Add(row)
        End If
        Return row
    End Function


    ''' <summary>
    ''' Retrieves the row for a particular Reader and Door from the in-memory cache.
    ''' </summary>
    ''' <param name="doorID">The ID of the Door to be retrieved</param>
    ''' <param name="readerID">The ID of the Reader to be retrieved</param>
    ''' <returns>The DataRow from the in-memory cache as it currently exists. This 
    ''' row can be in the process of being modified.</returns>
    ''' <remarks>If a Reader has not been assigned to the Door, the returned value will be nothing</remarks>
    Public Shared Function Find(doorID As Guid, readerID As Guid) As DataRow
        ' The key values must be given in primary key order: door first, then reader.
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {doorID, readerID})
    End Function

    ''' <summary>
    ''' Returns the Door ID of the door to which the given Reader is assigned.
    ''' </summary>
    ''' <param name="readerID">The Reader ID used to search for the Door ID in the 
    ''' in-memory cache.</param>
    ''' <returns>The ID of the Door to which the given Reader is assigned, 
    ''' or Guid.Empty if it is not assigned to a door.</returns>
    ''' <remarks>If the Reader is marked for deletion then the function returns
    ''' Guid.Empty.</remarks>
    Public Shared Function FindDoorID(readerID As Guid) As Guid
        ' The query runs twice, once for Count and once for the index. If a reader has several
        ' links, the first one found is returned.
        Dim doorIDs = From r As DataRow In Common.ds.Tables(tableName).Rows.Cast(Of Object)() Where r.RowState <> DataRowState.Deleted AndAlso CType(r(readerIDColumnName), Guid) = readerID Select r(doorIDColumnName)
        Dim result = If(doorIDs.Count > 0, doorIDs(0), Guid.Empty)
        ' Nothing converted to Guid gives Guid.Empty.
        If result Is Nothing Then Return Nothing
        Return CType(result, Guid)
    End Function

    ''' <summary>
    ''' Make row as deleted but do not remove it from table.
    ''' </summary>
    ''' <param name="rowACU">The row to be marked as deleted.</param>
    ''' <remarks></remarks>
    Public Shared Sub Delete(rowACU As DataRow)
        DeleteRow(rowACU)
    End Sub

    ''' <summary>
    ''' Saves the DataRows to the database
    ''' </summary>
    ''' <param name="rows">List of DataRows to be saved.</param>
    ''' <remarks></remarks>
    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Sets the RowState of the rows to indicate that they have been
    ''' persisted into the database.
    ''' </summary>
    ''' <param name="rows">The rows to be accepted as persisted.</param>
    ''' <remarks></remarks>
    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Deletes the row without marking it for deletion.
    ''' </summary>
    ''' <param name="doorID">The ID of the Door to be removed</param>
    ''' <param name="readerID">The ID of the Reader to be removed</param>
    ''' <remarks>Makes a Data Row detached</remarks>
    Public Shared Sub RemoveRowFromMemory(doorID As Guid, readerID As Guid)
        Dim row = Find(doorID, readerID)
        ' Remove detaches the row instead of marking it Deleted, so a later Save sends no DELETE
        ' for it.
        If row IsNot Nothing Then common.ds.Tables(tableName).Rows.Remove(row)
    End Sub
End Class
End Namespace
