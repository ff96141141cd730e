Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class LoggingReason

#Region " Class Variables "

    Private Shared tableName As String = "LoggingReason"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initialisers run before the Shared Sub New body, so the adapter exists before
    ''' the table schema is filled. It is shared by every caller, so its select command is only used
    ''' under a SyncLock.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

#End Region

#Region " Public Events "
    ''' <summary>
    ''' These are shared events, so a subscriber stays referenced by the class until its handler is
    ''' removed.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As System.EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As System.EventArgs)
    ''' <summary>
    ''' The handler receives a detached copy of the cached row, because the cached row is removed
    ''' from the table later in Populate.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
#End Region

    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

#Region " Adapter "

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim customDataAdapter As DbDataAdapter = Common.GetNewDataAdapter
        Dim customSelectCommand As DbCommand = Common.GetNewCommand(90)
        Dim customInsertCommand As DbCommand = Common.GetNewCommand(90)
        Dim customUpdateCommand As DbCommand = Common.GetNewCommand(90)
        Dim customDeleteCommand As DbCommand = Common.GetNewCommand(90)

        'selectcommand
        '-------------

        customSelectCommand.CommandText = "SELECT * FROM LoggingReason ORDER BY Reason"

        ' The select command owns one long-lived connection that Populate opens and closes on each
        ' call. Two callers must not use it at the same time.
        customSelectCommand.Connection = Common.GetNewConnection
        customDataAdapter.SelectCommand = customSelectCommand

        'insertcommand
        '-------------

        customInsertCommand.CommandText = "InsertLoggingReason"
        ' RowVersion is not sent. The server assigns it, and it is read back on the next Populate.
        customInsertCommand.CommandType = System.Data.CommandType.StoredProcedure
        customInsertCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customInsertCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Reason", _
                DbDataType.NVarChar, _
                50, _
                "Reason", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customInsertCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@SecurityLevel", _
                DbDataType.Int, _
                4, _
                "SecurityLevel", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customInsertCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@LastUpdate", _
                DbDataType.[DateTime], _
                8, _
                "LastUpdate", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customInsertCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@LastUpdateBy", _
                DbDataType.UniqueIdentifier, _
                16, _
                "LastUpdateBy", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customDataAdapter.InsertCommand = customInsertCommand

        'updatecommand
        '-------------

        customUpdateCommand.CommandText = "UpdateLoggingReason"
        customUpdateCommand.CommandType = System.Data.CommandType.StoredProcedure
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Reason", _
                DbDataType.NVarChar, _
                50, _
                "Reason", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@SecurityLevel", _
                DbDataType.Int, _
                4, _
                "SecurityLevel", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@LastUpdate", _
                DbDataType.[DateTime], _
                8, _
                "LastUpdate", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@LastUpdateBy", _
                DbDataType.UniqueIdentifier, _
                16, _
                "LastUpdateBy", _
                System.Data.DataRowVersion.Current, _
                False, _
                System.Data.ParameterDirection.Input))
        ' The Original version keeps the update aimed at the row as it was loaded, even if ID was
        ' edited in the cache. The update never changes ID.
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Original_ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                System.Data.DataRowVersion.Original, _
                False, _
                System.Data.ParameterDirection.Input))
        ' Rowversion is an 8-byte binary stamp. The Original value lets the procedure detect a row
        ' that changed on the server since it was loaded.
        customUpdateCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Original_RowVersion", _
                DbDataType.Image, _
                8, _
                "RowVersion", _
                System.Data.DataRowVersion.Original, _
                False, _
                System.Data.ParameterDirection.Input))

        customDataAdapter.UpdateCommand = customUpdateCommand

        'deletecommand
        '-------------

        customDeleteCommand.CommandText = "DELETE FROM LoggingReason WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        ' If the row was changed or deleted on the server, the WHERE clause matches nothing. The
        ' adapter then reports zero affected rows as a concurrency error.
        customDeleteCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Original_ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                System.Data.DataRowVersion.Original, _
                False, _
                System.Data.ParameterDirection.Input))
        customDeleteCommand.Parameters.Add( _
            Common.CreateParameter( _
                "@Original_RowVersion", _
                DbDataType.[Image], _
                8, _
                "RowVersion", _
                System.Data.DataRowVersion.Original, _
                False, _
                System.Data.ParameterDirection.Input))

        customDataAdapter.DeleteCommand = customDeleteCommand

        Return customDataAdapter
    End Function

#End Region

#Region " Populate "

    ''' <summary>
    ''' Gets all LoggingReasons from the database and caches them
    ''' </summary>
    ''' <param name="keepChanges">True to keep rows that have not been updated into the database.  False to overwrite them</param>
    ''' <remarks>If keepChanges is false, any rows in the cache that have been updated but not sent to the database, 
    ''' and any actions performed with them, will be lost.</remarks>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        'don't populate unless the database can be reached
        '-------------------------------------------------
        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        'the schema must be present
        '--------------------------
        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
            ' Without a schema nothing is cached, and the call returns quietly.
            Exit Sub
        End If

        'create a temporary table with the same schema as the main table - get the data
        'from the database into this temporary table
        '----------------------------------------------

        Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone

        'lock the selectcommand while we want to use it
        SyncLock theAdapter.SelectCommand

            ' A failed open clears CanConnect, so later Populate and IsAssigned calls return at
            ' once until something sets it again. Exit Sub inside SyncLock still releases the
            ' lock.
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        'for any rows in the dataset that are not in the temp table, raise the appropriate event and
        'remove them from the dataset - this allows the controller to remove itself and any children
        '------------------------------------------------------------------------------------------

        Dim dsRows As IEnumerable(Of DataRow) = From row As DataRow In Common.ds.Tables(tableName)

        If keepChanges Then

            ' Nothing or an empty list skips this step entirely.
            If Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then

                'if an ID has been recreated on the server, it may already have been deleted locally,
                'so only look for ID's in the list of changed ID's
                '---------------------------------------------------------------------------------------

                Dim deleteRows As IEnumerable(Of DataRow) = From delRow As DataRow In dsRows _
                                                            Where delRow.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(delRow.Item("ID"))

                ' The query is materialised first because rows are removed from the same table
                ' further down.
                Dim modifiedRowsDeleted As DataRow() = deleteRows.ToArray

                For Each row As DataRow In modifiedRowsDeleted

                    Dim relatedTempTableRow As DataRow = tempTable.Rows.Find(row.Item("ID"))

                    ' The row was edited locally but no longer exists on the server. Listeners get
                    ' a copy so they can recreate it.
                    If relatedTempTableRow Is Nothing Then

                        'we need to create the modified row that has been deleted on the server.
                        'But due to unique constraints, we need to create a new row

                        Dim theRow As DataRow = Common.ds.Tables(tableName).NewRow
                        For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                            theRow(column) = row(column)
                        Next

                        RaiseEvent ModifiedRowDeletedEvent(theRow)

                    End If

                Next


            End If

        End If

        'we need to find all ID's that have been deleted
        '-----------------------------------------------
        Dim dsRowsToDelete = dsRows.ToArray()

        ' A snapshot is needed because removing rows while enumerating the live query would fail
        ' with a modified-collection error.
        For Each row As DataRow In dsRowsToDelete

            Dim dtRow As DataRow = tempTable.Rows.Find(GetRowID(row))

            ' Added rows exist only in the cache, so their absence from the server is expected and
            ' they are kept.
            If dtRow Is Nothing And Not row.RowState = DataRowState.Added Then

                ' The event is raised before the removal, so handlers run while the row is still
                ' in the table.
                RaiseEvent RowDeletedEvent(GetRowID(row), New System.EventArgs)

                SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Rows.Remove(row)
                End SyncLock

            End If

        Next

        'at this point we have removed all rows from the cache that have been deleted on the
        'server - now we need to find all rows that have been added on the server and merge them
        'in with the cache.  First, get the maximum rowversion present in the current cache - 
        'this is the maximum rowversion of data sent from the server
        '---------------------------------------------------------------------------------------

        Dim maxRowVersion As Long = Common.GetMaxRowVersion(dsRows)

        'now get only the rows in the temp table that have a higher rowversion than the 
        'max rowversion of the dataset - that way, if a duplicate primary key has been
        'entered into the temp table, we will not merge it into the cache of any row that has
        'not been sent to the server - in other words, any changes made to the cache will not
        'be overwritten and a constraint exception will not be thrown because of duplicate keys
        '----------------------------------------------------------------------------------------

        Dim newRows As List(Of DataRow) = New List(Of DataRow)(From row As DataRow In tempTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

        'if keepchanges is true, then all any rows in the temp table that have a duplicate key
        'and are not flagged as added will be acceptchanged.  This is because if they are duplicated rows,
        'and they are not flagged as added, it must be that they were added to the server and
        'merged into cache previously - because the cache has not been sent to the server,
        'and a duplicate has been created on the server, the only recourse is to remove the version
        'in the temp table and overwite the version in cache.  Effectively this is a merge
        '----------------------------------------------------------------------------------------

        Dim rowsToAcceptChanges As New List(Of DataRow)

        ' Only server rows stamped above the cache maximum reach here. If the cache maximum is
        ' 1000, server rows stamped 998, 1000 and 1005 leave only 1005. The maximum is taken after
        ' the deletions above, because dsRows is a live query. The list is copied so that
        ' newRows.Remove can be called inside the loop.
        For Each row As DataRow In newRows.ToArray

            'if the key exists already in the dataset
            Dim ID As Guid = row("ID")
            ' dsRows is re-evaluated against the current cache table on every pass.
            Dim relatedDatasetRow As DataRow = (From dbRow In dsRows
                                                Where GetRowID(dbRow).Equals(ID)).FirstOrDefault

            ' The event carries the temp-table row, not the cached row, and it fires before the
            ' merge below adds the row to the cache.
            If relatedDatasetRow Is Nothing Then

                'raise the event to create any dependent objects
                RaiseEvent RowAddedEvent(row, New System.EventArgs)

            ElseIf keepChanges AndAlso relatedDatasetRow.RowState = DataRowState.Unchanged Then

                'we have to do two things here
                'we can't acceptchanges on a row while it is in the dataset that is being enumerated
                'so we have to add it to a temporary dataset to accept changes later
                rowsToAcceptChanges.Add(row)

                'and we need to remove it from being merged into the dataset
                newRows.Remove(row)

            End If

        Next

        'on any public table, to alert the datagridview that rows have changed, 
        'under any circumstances except where the table is currently being read (here) we must 
        'lock the base table before adding or removing any rows from it
        'hence the following line.

        SyncLock Common.ds.Tables(tableName)

            'accept changes for rows in the cache that we want to keep but are also in the temp table
            'we have to do it here because acceptchanges cannot be called while enumerating the dataset
            If rowsToAcceptChanges.Count > 0 Then
                ' preserveChanges is False, so server values replace the cached Unchanged copies
                ' of these rows.
                Common.ds.Merge(rowsToAcceptChanges.ToArray, False, MissingSchemaAction.Ignore)
            End If

            'merge the temp table rows that aren't present in the dataset into the dataset
            'if keepChanges is true, pass in true else pass in false.  If it is false, 
            'merge handles any duplicate keys, overwriting the values in the cache with those
            'from the server
            If newRows.Count > 0 Then
                ' With keepChanges True, cached rows that have local edits keep their current
                ' values. With False, the server values overwrite them.
                Common.ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock

    End Sub

    Private Shared Function GetRowID(ByVal row As DataRow) As Object
        If row.RowState = DataRowState.Deleted Then Return row("ID", DataRowVersion.Original)
        Return row("ID")
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Gets all LoggingReasons as a collection of objects
    ''' </summary>
    ''' <returns>A collection of LoggingReason objects</returns>
    Public Shared Function GetLoggingReasons() As IEnumerable(Of Valvivio.LoggingReason)

        ' Populate runs with keepChanges False, so unsaved edits in the cache are overwritten by
        ' server data before the list is built. The result is a lazy query over the cache,
        ' evaluated only when it is enumerated.
        Populate()

        Return From row As DataRow In Common.ds.Tables(tableName) _
                Select New Valvivio.LoggingReason(row)
    End Function

    ''' <summary>
    ''' Gets an LoggingReason
    ''' </summary>
    ''' <param name="LoggingReasonID">The LoggingReasonID of the Object to be retrieved</param>
    ''' <returns>An LoggingReason object</returns>
    Public Shared Function GetLoggingReason(ByVal LoggingReasonID As Guid) As Valvivio.LoggingReason

        ' This reads only the cache and does not call Populate. Equals compares the boxed Guids by
        ' value.
        Dim theRows As EnumerableRowCollection(Of Valvivio.LoggingReason) = _
            From row As DataRow In Common.ds.Tables(tableName) _
            Where Equals(row("ID"), LoggingReasonID) _
            Select New Valvivio.LoggingReason(row)

        ' Indexing a query result uses ElementAtOrDefault, so an ID that is not cached returns
        ' Nothing rather than throwing.
        Return theRows(0)
    End Function

    ''' <summary>
    ''' Creates a LoggingReason Row
    ''' </summary>
    ''' <returns>A row of type LoggingReason</returns>
    Public Shared Function Create() As DataRow
        Return Common.CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Adds an LoggingReason row
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        Common.AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' Deletes an LoggingReason
    ''' </summary>
    ''' <param name="row">The row to marked for delete</param>
    ''' <remarks>Accept changes must be called on the table in order for the change to
    ''' take effect in the database</remarks>
    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Saves a row
    ''' </summary>
    ''' <param name="row">The row to save</param>
    ''' <param name="transaction">The transaction in which to save</param>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Saves an array of rows
    ''' </summary>
    ''' <param name="rows">The rows to save</param>
    ''' <param name="transaction">The transaction in which to save the rows</param>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Accepts changes made to this row after it was loaded or the last AcceptChanges was called
    ''' </summary>
    ''' <param name="row">The row to AcceptChanges</param>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Accepts changes made to these rows after they were loaded or the last AcceptChanges was called
    ''' </summary>
    ''' <param name="rows">The rows to AcceptChanges</param>
    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Find a row by primary key
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' This needs the primary key on ID that comes from the schema, and returns Nothing when
        ' the ID is not cached.
        Return Common.ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' Retrieves the maximum rowversion present in the dataset for this table.
    ''' </summary>
    ''' <returns>The maximum rowversion retrieved as a 64-bit signed integer - that is,
    ''' the highest stamp applied to the most recently-dealt-with row</returns>
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    ''' <summary>
    ''' The result is True when any LoggingSettings row references this reason. It is also False
    ''' when the database cannot be reached, so False alone does not mean the reason is unused.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean

        If Not DbExtensions.DatabaseState.CanConnect Then Return False
        Using c As DbConnection = Common.GetNewConnection
            Using cmd As DbCommand = Common.GetNewCommand(90)
                cmd.CommandText = "SELECT ID FROM LoggingSettings WHERE LoggingReason_ID = @ID"
                cmd.Connection = c
                cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                Try
                    c.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return False
                End Try
                Using dr As DbDataReader = cmd.ExecuteReader
                    ' Only existence matters, so no rows are read.
                    If dr.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using

    End Function

#End Region

End Class
End Namespace
