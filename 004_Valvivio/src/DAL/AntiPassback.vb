' Caches AntiPassback rows, keyed by ID, in the shared DataSet and exchanges them with the
' database through one shared adapter: a SELECT by ID, insert and update stored procedures, and a
' DELETE by original ID. Populate fetches one record into a scratch clone, merges only rows whose
' RowVersion is newer than the cached maximum, and with keepChanges protects local edits. A
' locally modified record the server no longer returns is not dropped from the cache; a detached
' copy of it is raised through ModifiedAntiPassbackeRemoved. Save adds such never-attached rows to
' the table before writing.
Imports System.Data.Common

Namespace DAL
    Friend Class AntiPassback

        Private Shared tableName As String = "AntiPassback"
        Private Shared theAdapter As DbDataAdapter = CreateAntiPassbackDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Listeners receive a detached copy of a locally modified row whose record the server did
        ''' not return.
        ''' </summary>
        Public Delegate Sub ModifiedAntiPassbackeRemovedEventHandler(ByVal row As DataRow)
        Public Shared Event ModifiedAntiPassbackeRemoved As ModifiedAntiPassbackeRemovedEventHandler

        Private Shared Function CreateAntiPassbackDataAdapter() As DbDataAdapter
            Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

            Dim theCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            theCommand.CommandText = "SELECT * FROM AntiPassback WHERE ID = @ID"
            theCommand.Connection = GetNewConnection()
            theCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = theCommand

            insertCommand.CommandText = "InsertAntiPassback"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@AntiPassbackMode", Enums.DbDataType.Int, 4, "AntiPassbackMode", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@AntiPassbackTimedMinutes", Enums.DbDataType.Int, 4, "AntiPassbackTimedMinutes", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@AntiPassbackGlobalExecutive", Enums.DbDataType.Bit, 1, "AntiPassbackGlobalExecutive", DataRowVersion.Current, True, ParameterDirection.Input))
            theAdapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateAntiPassback"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@AntiPassbackMode", Enums.DbDataType.Int, 4, "AntiPassbackMode", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@AntiPassbackTimedMinutes", Enums.DbDataType.Int, 4, "AntiPassbackTimedMinutes", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@AntiPassbackGlobalExecutive", Enums.DbDataType.Bit, 1, "AntiPassbackGlobalExecutive", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Update matches both the original ID and original RowVersion; the delete below
            ' matches the ID alone.
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.UpdateCommand = updateCommand

            deleteCommand.CommandText = "DELETE FROM AntiPassback WHERE ID = @Original_ID"
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.DeleteCommand = deleteCommand

            Return theAdapter
        End Function

        ''' <summary>
        ''' Refreshes the cached row for one ID; it returns unchanged if CanConnect is false or the
        ''' schema cannot load, and after a failed open it logs and clears CanConnect. modifiedIDs
        ''' matters only when keepChanges is True.
        ''' </summary>
        Public Shared Sub Populate(ByVal antiPassbackID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            Dim maxRowVersion As Long

            If Not DatabaseState.CanConnect Then Exit Sub

            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then Exit Sub
            End If

            ' A row-less clone with the same primary key, so Rows.Find works on fetched rows
            ' before they reach the cache.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone


            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ID").Value = antiPassbackID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deleted rows are excluded first because reading r("ID") on a deleted row throws;
            ' AndAlso stops before that read. Cached rows missing from the server are not removed
            ' here.
            Dim allRows = From r As DataRow In ds.Tables(tableName) Where (Not r.RowState = DataRowState.Deleted) AndAlso (r("ID") = antiPassbackID) Select r

            If keepChanges Then
                If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    ' For each cached row listed as modified that the server did not return, a new
                    ' detached row is filled column by column from the cached row's current values
                    ' and raised; the cached row itself stays.
                    Dim query = From r As DataRow In allRows Where modifiedIDs.Contains(r("ID"))
                    For Each r As DataRow In query.ToArray
                        If tempTable.Rows.Find(r("ID")) Is Nothing Then
                            Dim newRow As DataRow = ds.Tables(tableName).NewRow
                            For Each o As Object In ds.Tables(tableName).Columns
                                newRow(o) = r(o)
                            Next
                            RaiseEvent ModifiedAntiPassbackeRemoved(newRow)
                        End If
                    Next
                End If
            End If

            ' Fetched rows above this maximum count as changed: with a cached maximum of 100, a
            ' fetched 101 is merged and a fetched 100 is not.
            maxRowVersion = Common.GetMaxRowVersion(allRows)

            Dim changedRows As New List(Of DataRow)(From row As DataRow In tempTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
            Dim unchangedModifiedRows As New List(Of DataRow)

            ' Only under keepChanges does a fetched row whose cached row is Unchanged move to a
            ' list merged with preserveChanges False, overwriting it; edited or uncached ones
            ' merge with preserveChanges set to keepChanges.
            For Each tempRow3 In changedRows.ToArray
                Dim activeRow3 = allRows.FirstOrDefault(Function(x) x("ID") = tempRow3("ID"))
                If activeRow3 IsNot Nothing Then
                    If keepChanges Then
                        If activeRow3.RowState = DataRowState.Unchanged Then
                            unchangedModifiedRows.Add(tempRow3) : changedRows.Remove(tempRow3)
                        End If
                    End If
                End If
            Next

            SyncLock ds.Tables(tableName)
                If unchangedModifiedRows.Count > 0 Then ds.Merge(unchangedModifiedRows.ToArray, False, MissingSchemaAction.Ignore)
                If changedRows.Count > 0 Then ds.Merge(changedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

        Public Shared Function GetAntiPassback(ByVal antiPassbackID As Guid,
                                               ByVal parent As Valvivio.ACU) As Valvivio.AntiPassback
            Populate(antiPassbackID)
            If table.Columns.Count = 0 Then Return Nothing
            ' Find searches the primary key after the refresh and yields Nothing when no cached
            ' row has that ID; that result is what the constructor receives.
            Return New Valvivio.AntiPassback(ds.Tables(tableName).Rows.Find(antiPassbackID), parent)
        End Function

        Public Shared Function GetMaxRowVersion(ByVal antipassbackID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "ID", antipassbackID)
        End Function

        Public Shared Function Create() As DataRow
            Return DAL.Common.CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' A detached row with no Original version has never been in the table, such as a copy
            ' raised by ModifiedAntiPassbackeRemoved; adding it gives it the Added state before
            ' Common.Save runs.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName, False)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

    End Class
End Namespace
