' Keeps the shared in-memory IORule table in ds in step with the database one panel at a time, and
' sends saves through a single shared data adapter. Populate reads a panel's rows into a scratch
' clone, then raises events for rows that vanished, rows that newly appeared and user-edited rows
' that are gone. It removes the vanished rows and merges in only fetched rows whose RowVersion is
' above the highest one already held locally. GetIORules refreshes through Populate and then wraps
' the rows for binding, while the other members pass straight to shared helpers. The adapter and
' table are built once by shared initializers, so the select command's parameter and connection
' are shared between callers and guarded by SyncLock.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class IORule

#Region " Events "

        ''' <summary>
        ''' Raised by Populate with the ID of a local, non-Added row the database no longer returns,
        ''' just before that row is removed from the table.
        ''' </summary>
        Public Shared Event IORuleDeleted(ByVal id As Guid, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised with the freshly fetched row from Populate's scratch table, before it is merged,
        ''' when no local row has its ID.
        ''' </summary>
        Public Shared Event IORuleAdded(ByVal row As DataRow, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised with a detached copy of a watched local row that the database no longer returns;
        ''' the real row is removed afterwards by the deletion pass.
        ''' </summary>
        Public Shared Event ModifiedIORuleRemoved(ByVal row As DataRow)

#End Region

#Region " Class Member Declarations "
        ''' <summary>
        ''' Shared initializers run in declaration order, so tableName is set before
        ''' CreateTableAndFillSchema uses it.
        ''' </summary>
        Private Shared tableName As String = "IORule", theAdapter As DbDataAdapter = CreateIORuleDataAdapter(),
                      table As DataTable = CreateTableAndFillSchema(tableName)
#End Region

#Region " Methods "

        ''' <summary>
        ''' Builds the one adapter shared by all calls. Only the select command is given a
        ''' connection here.
        ''' </summary>
        Private Shared Function CreateIORuleDataAdapter() As DbDataAdapter

            Dim IORuleDA As DbDataAdapter = GetNewDataAdapter()
            '
            'SelectCommand
            '
            Dim SelectCommand = GetNewCommand(90)

            '
            'InsertCommand
            '
            Dim InsertCommand = GetNewCommand(90)

            '
            'UpdateCommand
            '
            Dim UpdateCommand = GetNewCommand(90)

            '
            'DeleteCommand
            '
            Dim DeleteCommand = GetNewCommand(90)

            ' Populate sets @Panel_ID before every fill, so one command serves all panels.
            SelectCommand.CommandText = "SELECT * FROM IORule WHERE Panel_ID = @Panel_ID"
            SelectCommand.Connection = GetNewConnection()
            SelectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            IORuleDA.SelectCommand = SelectCommand
            '
            'IORule_Insert
            '
            InsertCommand.CommandText = "InsertIORule"
            InsertCommand.CommandType = CommandType.StoredProcedure

            ' Each parameter is bound to a source column with the Current version, so the adapter
            ' copies the row's present values when it saves.
            InsertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@OutputPanel_ID", DbDataType.UniqueIdentifier, 16, "OutputPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

            IORuleDA.InsertCommand = InsertCommand
            '
            'IORule_Update
            '
            UpdateCommand.CommandText = "UpdateIORule"
            UpdateCommand.CommandType = CommandType.StoredProcedure

            UpdateCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@OutputPanel_ID", DbDataType.UniqueIdentifier, 16, "OutputPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The row is identified by its Original ID, and the RowVersion last read is passed
            ' alongside it. No current @ID is sent, so a changed ID is not written.
            UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            IORuleDA.UpdateCommand = UpdateCommand
            '
            'IORule_Delete
            '
            DeleteCommand.CommandText = "DELETE FROM IORule WHERE ID = @Original_ID"
            ' Original version is required because a deleted row has no Current values from which
            ' to take its ID.
            DeleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

            IORuleDA.DeleteCommand = DeleteCommand

            Return IORuleDA

        End Function

        ''' <summary>
        ''' keepChanges preserves local edits during the merge. modifiedIDs names rows being edited
        ''' and is extended in place when the caller passes a list.
        ''' </summary>
        Public Shared Sub Populate(ByVal acuID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            ' A failed open below clears this flag, so later calls return at once without touching
            ' ds until the flag is set again.
            If Not DatabaseState.CanConnect Then Return
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then Return
            End If

            ' Fetching into a clone leaves ds untouched until the merge, and the clone carries the
            ' primary key that Rows.Find below needs.
            Dim currentTable As DataTable = ds.Tables(tableName).Clone

            ' The parameter value and connection belong to the one shared command, so concurrent
            ' fills must not interleave.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Panel_ID").Value = acuID
                Try
                    ' On failure the error is logged, the database is marked unreachable, and ds
                    ' is left as it was.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try

                Try
                    theAdapter.Fill(currentTable)
                Finally
                    ' The connection closes even if Fill throws; the exception then propagates
                    ' past the merge.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' rows that are already in the table adapter.
            Dim tableAdapterRows As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable.Where(Function(r) _
              (r.RowState <> DataRowState.Deleted) AndAlso
               Equals(r("Panel_ID"), acuID))

            If keepChanges Then
                ' add the id for the rows being edited by the user.
                If modifiedIDs Is Nothing Then modifiedIDs = New List(Of Guid)
                ' Every local Modified row for the panel is added to the watch list, and IDs
                ' already present are skipped so none is listed twice.
                modifiedIDs.AddRange((From r In tableAdapterRows Where (r.RowState = DataRowState.Modified) And (Not modifiedIDs.Contains(DirectCast(r("ID"), Guid))) Select DirectCast(r("ID"), Guid)))
            End If

            ' get the rows of the table adapater with the ids for rows being edited by the user.

            If keepChanges AndAlso (modifiedIDs IsNot Nothing) AndAlso (modifiedIDs.Count > 0) Then
                Dim rowsToCheck = tableAdapterRows.Where(Function(r) modifiedIDs.Contains(DirectCast(r("ID"), Guid)))
                ' A copy is raised instead of the row itself because the deletion pass below
                ' removes that row from the table.
                For Each row In rowsToCheck.ToArray
                    ' the row wasn't updated, so do it now.
                    If currentTable.Rows.Find(row("ID")) Is Nothing Then
                        Dim newRow As DataRow = ds.Tables(tableName).NewRow
                        For Each colName In ds.Tables(tableName).Columns
                            newRow(colName) = row(colName)
                        Next
                        RaiseEvent ModifiedIORuleRemoved(newRow)
                    End If
                Next
            End If

            ' Rows not returned by the database are removed with Rows.Remove, not Delete, so no
            ' delete is sent back; Added rows are skipped because they are not saved yet. ToArray
            ' snapshots the lazy query before the collection changes.
            For Each row In tableAdapterRows.ToArray
                ' the row has been deleted.
                If (currentTable.Rows.Find(row("ID")) Is Nothing) And (row.RowState <> DataRowState.Added) Then
                    RaiseEvent IORuleDeleted(row("ID"), New EventArgs)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' tableAdapterRows is re-evaluated here, so removed rows no longer count. For example,
            ' if local rows hold versions 10 and 12, only fetched rows above 12 go on to the
            ' merge.
            Dim rv As Long = Common.GetMaxRowVersion(tableAdapterRows)

            ' rows in the reader before merging
            Dim allRows As New List(Of DataRow)(currentTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), rv) > 0))
            Dim additions As DataTable = ds.Tables(tableName).Clone
            Dim unchangedReplaced As DataTable = ds.Tables(tableName).Clone

            For Each row In allRows.ToArray

                Dim ID As Object = row("ID")
                ' A match is looked up only among surviving local rows for this panel.
                Dim existingRow As DataRow = tableAdapterRows.FirstOrDefault(Function(x) Equals(x("ID"), ID))

                ' row was added.
                If existingRow Is Nothing Then
                    RaiseEvent IORuleAdded(row, New EventArgs)
                    additions.ImportRow(row)
                    allRows.Remove(row)

                    ' user wants to keep changes, and the database row is unchanged.
                    ' to prevent a merge conflict, accept the changes immediately after the merge.
                ElseIf keepChanges AndAlso (existingRow.RowState = DataRowState.Unchanged) Then
                    ' Rows headed here are merged with preserveChanges False, so database values
                    ' overwrite the unedited local row even while keepChanges is set.
                    unchangedReplaced.ImportRow(row)

                Else
                    ' For new rows and edited local rows, preserveChanges follows keepChanges.
                    ' When True, the local current values survive and the fetched values become
                    ' the row's original version.
                    additions.ImportRow(row)
                End If
            Next

            ' Both merges run under the table lock. MissingSchemaAction.Ignore drops fetched
            ' columns that the shared table lacks.
            SyncLock ds.Tables(tableName)
                If unchangedReplaced.Rows.Count > 0 Then
                    ds.Tables(tableName).Merge(unchangedReplaced, False, MissingSchemaAction.Ignore)
                End If
                If additions.Rows.Count > 0 Then
                    ds.Tables(tableName).Merge(additions, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End Sub

        Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
        End Function

        ''' <summary>
        ''' Refreshes with keepChanges False, so local edits on rows with a newer database version
        ''' are overwritten before wrapping. Each call builds new wrapper objects over the same
        ''' DataRows.
        ''' </summary>
        Public Shared Function GetIORules(ByVal panel As Global.Valvivio.ACU) As ObservableCollection(Of Valvivio.IORule)

            Populate(panel.ID, False, Nothing)

            Dim query = From row In ds.Tables(tableName)
                        Where (row.RowState <> DataRowState.Deleted) AndAlso Equals(row("Panel_ID"), panel.ID)
                        Select New Valvivio.IORule(row, panel)

            Return New ObservableCollection(Of Valvivio.IORule)(query)

        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Saves through the shared adapter inside the caller's transaction, using the stored
        ''' procedures and delete command built above.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Same as the single-row overload, applied to the whole array through the one shared
        ''' adapter.
        ''' </summary>
        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName, False)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

#End Region

    End Class
End Namespace
