' Keeps the shared DataSet's copy of non-global optional fields in step with the database through
' one shared adapter built when the class is first used. Populate fills a scratch table from the
' database, reports and drops local rows the database no longer has, then merges rows whose
' RowVersion is newer than anything held locally. The other shared methods create, find, add,
' delete, save and accept rows in that same table, and saving goes through the adapter's insert,
' update and delete commands. GetOptionalFields runs Populate before reading, so its results
' reflect the latest database state.
Imports System.Data.Common

Namespace DAL
Friend Class SiteOptionalField

    Shared Event SiteOptionalFieldDeleted(ByVal id As Guid, ByVal e As EventArgs)
    Shared Event SiteOptionalFieldAdded(ByVal id As DataRow, ByVal e As EventArgs)
    Shared Event ModifiedSiteOptionalFieldRemoved(ByVal row As DataRow)
    Shared tableName As String = "SiteOptionalField"
    ''' <summary>
    ''' Shared by every caller, so Populate locks the select command while it opens, fills and
    ''' closes the connection.
    ''' </summary>
    Shared theAdapter As DbDataAdapter = CreateOptionalFieldDataAdapter()
    ''' <summary>
    ''' Populate and GetOptionalFields treat zero columns here as a sign that the schema failed to
    ''' load.
    ''' </summary>
    Shared table As DataTable = Common.CreateTableAndFillSchema(tableName, "OptionalField")

    Private Shared Function CreateOptionalFieldDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = Common.GetNewDataAdapter

        Dim selectCmd As DbCommand = Common.GetNewCommand(90)
        Dim insertCmd As DbCommand = Common.GetNewCommand(90)
        Dim updateCmd As DbCommand = Common.GetNewCommand(90)
        Dim deleteCmd As DbCommand = Common.GetNewCommand(90)

        ' Only non-global fields are loaded, so global ones never enter this table.
        selectCmd.CommandText = "SELECT * FROM OptionalField Where IsGlobal=0 ORDER BY Name"
        selectCmd.Connection = Common.GetNewConnection
        da.SelectCommand = selectCmd

        insertCmd.CommandText = "INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel, LastUpdate, LastUpdateBy) VALUES (@ID, @Name, @Type, @IsGlobal, @SecurityLevel, @LastUpdate, @LastUpdateBy)"
        insertCmd.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID"))
        insertCmd.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name"))
        insertCmd.Parameters.Add(Common.CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type"))
        insertCmd.Parameters.Add(Common.CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal"))
        insertCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel"))
        insertCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate"))
        insertCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))
        da.InsertCommand = insertCmd

        ' Optimistic concurrency: the row is matched by its original ID and RowVersion, so if
        ' anyone else has changed it since it was loaded, no row is affected.
        updateCmd.CommandText = "UPDATE OptionalField SET    Name = @Name, Type = @Type, IsGlobal = @IsGlobal, SecurityLevel = @SecurityLevel, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE  ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        updateCmd.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name"))
        updateCmd.Parameters.Add(Common.CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type"))
        updateCmd.Parameters.Add(Common.CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal"))
        updateCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel"))
        updateCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate"))
        updateCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))
        ' Original versions are used so that the WHERE clause targets the row as it was loaded,
        ' even if the in-memory values were edited.
        updateCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        updateCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))
        da.UpdateCommand = updateCmd

        ' The delete goes through a stored procedure that needs only the original ID.
        deleteCmd.CommandText = "sp_deleteOptionalField"
        deleteCmd.CommandType = CommandType.StoredProcedure
        deleteCmd.Parameters.Add(Common.CreateParameter("@optFieldID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        da.DeleteCommand = deleteCmd

        Return da
    End Function

    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)


        ' Once an open has failed, the flag stays false and every later call returns here until
        ' something else sets it back.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Return
        End If


        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table, "OptionalField") Then
                Return
            End If
        End If

        ' Clone copies the structure and primary key but no rows, so Rows.Find works on the
        ' fetched copy.
        Dim tmpTable As DataTable = Common.ds.Tables(tableName).Clone

        SyncLock (theAdapter.SelectCommand)
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(tmpTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' This query is deferred and is re-evaluated each time it is enumerated, so later uses see
        ' rows removed below; ToArray snapshots it before the table is changed.
        Dim rowsNotDeleted As IEnumerable(Of DataRow) = From r As DataRow In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted


        ' When a locally edited row has vanished from the database, its values are copied into a
        ' new detached row so handlers still get them after the loop below removes the original.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim rows As IEnumerable(Of DataRow) = From r As DataRow In rowsNotDeleted Where modifiedIDs.Contains(r("ID"))

            For Each row As DataRow In rows.ToArray
                Dim tmp = tmpTable.Rows.Find(row.Item("ID"))
                If Not tmp Is Nothing Then Continue For

                Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow
                For Each col In Common.ds.Tables(tableName).Columns
                    newRow.Item(col) = row.Item(col)
                Next
                RaiseEvent ModifiedSiteOptionalFieldRemoved(newRow)

            Next

        End If

        ' A local row missing from the fetch is treated as deleted elsewhere, unless it was added
        ' locally and has never been saved.
        For Each row In rowsNotDeleted.ToArray
            Dim tmpRow = tmpTable.Rows.Find(row.Item("ID"))
            If tmpRow IsNot Nothing Then Continue For
            If row.RowState = DataRowState.Added Then Continue For

            RaiseEvent SiteOptionalFieldDeleted(row.Item("ID"), New System.EventArgs)
            SyncLock Common.ds.Tables(tableName)
                Common.ds.Tables(tableName).Rows.Remove(row)
            End SyncLock
        Next

        ' Only fetched rows newer than the newest local version count as changes; for example, if
        ' the local maximum is 500, a row with version 501 is merged and one with 500 is skipped.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsNotDeleted)

        Dim changes As New List(Of DataRow)(From row In tmpTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
        Dim addedOrMerged As New List(Of DataRow)

        'in theory all modifications will be performed here
        For Each row As DataRow In changes.ToArray
            Dim id As Object = row.Item("ID")

            ' Finds the local row with the same ID.
            Dim result As DataRow = rowsNotDeleted.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), id))

            ' A row not held locally is announced and stays in changes, so the merge below inserts
            ' it.
            If result Is Nothing Then
                RaiseEvent SiteOptionalFieldAdded(row, New System.EventArgs)

            ElseIf keepChanges AndAlso result.RowState = DataRowState.Unchanged Then
                addedOrMerged.Add(row)
                changes.Remove(row)

            End If

        Next

        SyncLock (Common.ds.Tables(tableName))

            ' preserveChanges False overwrites both the current and original values with the
            ' server's.
            If addedOrMerged.Count > 0 Then Common.ds.Merge(addedOrMerged.ToArray, False, MissingSchemaAction.Ignore)

            ' With keepChanges, locally edited rows keep their current values, and only their
            ' original values and RowVersion are updated from the server.
            If changes.Count > 0 Then Common.ds.Merge(changes.ToArray, keepChanges, MissingSchemaAction.Ignore)

        End SyncLock


    End Sub

    ''' <summary>
    ''' The query is deferred, so OptionalField objects are built only when the caller enumerates
    ''' it.
    ''' </summary>
    Public Shared Function GetOptionalFields() As IEnumerable(Of OptionalField)
        Populate()
        ' Returns an empty sequence when the schema never loaded, rather than reading a table with
        ' no columns.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of OptionalField)()
        Return From row As DataRow In Common.ds.Tables(tableName).Rows Select New OptionalField(row)
    End Function
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function
    Public Shared Function Create() As DataRow
        Return Common.CreateRow(tableName)
    End Function
    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub
    ''' <summary>
    ''' Uses the shared adapter, so the insert, update and delete commands built above run inside
    ''' the caller's transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Sub CleanUpReferences(ByVal rows() As DataRow)
        For Each row In rows
            ' The Original version is read because a deleted row's current values can no longer be
            ' accessed.
            Dim id As Guid = row.Item("ID", DataRowVersion.Original)
            RaiseEvent SiteOptionalFieldDeleted(id, New System.EventArgs)
        Next
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)

        ' Only detached rows are attached; a row already in a table is left as it is, because
        ' adding it again would throw.
        If row.RowState = DataRowState.Detached Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Lookup by primary key; returns Nothing when the table is missing or no row has that ID.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        If Common.ds.Tables(tableName) Is Nothing Then
            Return Nothing
        End If
        Return Common.ds.Tables(tableName).Rows.Find(ID)
    End Function

End Class
End Namespace
