Imports System.Data.Common

Namespace DAL
    Friend Class Input

        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "Input"
        Private Shared table As DataTable

        Shared Sub New()
            theAdapter = CreateInputDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler table.RowChanged, AddressOf OnRowChanged
        End Sub

        Private Shared Function CreateInputDataAdapter() As DbDataAdapter

            Dim newAdapter As DbDataAdapter = Common.GetNewDataAdapter

            Dim InputSelectCommand As DbCommand = Common.GetNewCommand(90)
            Dim InputInsertCommand As DbCommand = Common.GetNewCommand(90)
            Dim InputUpdateCommand As DbCommand = Common.GetNewCommand(90)
            Dim InputDeleteCommand As DbCommand = Common.GetNewCommand(90)

            'Select Command
            InputSelectCommand.CommandText = "SELECT * FROM Input WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
            InputSelectCommand.Connection = Common.GetNewConnection()
            InputSelectCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            newAdapter.SelectCommand = InputSelectCommand

            'Insert command
            InputInsertCommand.CommandText = "InsertInput"
            InputInsertCommand.CommandType = CommandType.StoredProcedure
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Mode", Enums.DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@AssignedOutput_ID", Enums.DbDataType.UniqueIdentifier, 16, "AssignedOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            InputInsertCommand.Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            newAdapter.InsertCommand = InputInsertCommand

            'Update Command
            InputUpdateCommand.CommandText = "UpdateInput"
            InputUpdateCommand.CommandType = CommandType.StoredProcedure
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Mode", Enums.DbDataType.Int, 4, "Mode", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@AssignedOutput_ID", Enums.DbDataType.UniqueIdentifier, 16, "AssignedOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Original version, so the procedure targets the stored row even if ID was edited
            ' locally.
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' The update procedure receives the RowVersion the row was loaded with, not its
            ' current value.
            InputUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            newAdapter.UpdateCommand = InputUpdateCommand

            'Delete Command
            InputDeleteCommand.CommandText = "Update Input Set Deleted = 1 WHERE ID = @Original_ID"
            InputDeleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            newAdapter.DeleteCommand = InputDeleteCommand

            Return newAdapter

        End Function

        Public Shared Sub Populate(panelID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

            ' Offline calls return with the cache unchanged.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

            ' First call to either populate will create schema
            If table.Columns.Count = 0 Then
                If Not Common.FillSchema(table) Then Exit Sub
            End If

            ' Clone copies schema and key only, so the fetch never touches the cache until the
            ' merge.
            Dim inputTable As DataTable = Common.ds.Tables(tableName).Clone

            ' The select command and its connection are shared by all callers. Setting the
            ' parameter, opening, filling and closing must stay inside this lock.
            SyncLock theAdapter.SelectCommand 'Protect this command from being called from another thread at the same time, which would cause problems
                theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Clearing CanConnect makes later calls return at their first check instead of
                    ' retrying the connection.
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(inputTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Get all rows we currently have cached for this panel that are not deleted
            Dim deleted As IEnumerable(Of DataRow) = Common.ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Equals(r.Item("Panel_ID"), panelID))

            ' If keeping local changes, then we need to make sure we don't delete
            ' records that have been added locally but have not been uploaded yet.
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                ' See if we need to preserve any unsaved locally added Inputs
                Dim preserveBuilder As New Text.StringBuilder

                ' Find any ids in modifiedIDs that are not present in the inputs fetched from DB
                For Each id As Guid In modifiedIDs
                    ' Rows.Find relies on the primary key copied by Clone. Nothing is returned for
                    ' ids missing from the fetch, such as unsaved local additions, ids flagged
                    ' deleted or ids of another panel.
                    If inputTable.Rows.Find(id) Is Nothing Then
                        preserveBuilder.Append(String.Format("'{0}',", id.ToString))
                    End If
                Next

                ' Fetch any additional inputs we need to retain
                If preserveBuilder.Length > 0 Then

                    ' trailing comma
                    preserveBuilder.Remove(preserveBuilder.Length - 1, 1)

                    ' Build the connection and data adapter for outsiders
                    Using preserveConn As DbConnection = Common.GetNewConnection, _
                        preserveAdapter As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", tableName, panelID.ToString, preserveBuilder.ToString), preserveConn, 90)

                        Try
                            preserveConn.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            ' Leaving here discards the first fetch too, so the cache stays as it
                            ' was.
                            Exit Sub
                        End Try

                        preserveAdapter.Fill(inputTable)
                    End Using
                End If
            End If

            ' At this point, inputTable contains only updated records for the original query, which may or may not include
            ' outsiders that were pulled in when we were preserving unsaved local changes.

            ' Iterate through all rows in deleted and remove any cached rows that were not returned from the database
            SyncLock Common.ds.Tables(tableName) 'Prevent the table from being modified by another thread
                For Each deletedRow As DataRow In deleted.ToArray
                    If inputTable.Rows.Find(deletedRow.Item("ID")) Is Nothing Then
                        Common.ds.Tables(tableName).Rows.Remove(deletedRow)
                    End If
                Next
            End SyncLock

            ' Because "deleted" is deferred, this sees only the cached rows that survived the
            ' removal above. For example, a cached maximum of 5000 keeps a fetched row at 5010 and
            ' skips one at 4990.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(deleted)

            ' Get any rows in inputTable that are newer than the max we currently have in ds
            Dim inputs As New List(Of DataRow)(From row As DataRow In inputTable.AsEnumerable Where TimestampOperators.Compare(row.Item("RowVersion"), maxRowVersion) > 0)

            ' Create clones of the schema-only table for new and preserved / updated inputs
            Dim newInputTable As DataTable = Common.ds.Tables(tableName).Clone
            Dim preservedInputTable As DataTable = Common.ds.Tables(tableName).Clone

            ' Iterate through the rows that are newer than our max so far and add them either to new table for merging, or import them directly.
            For Each row As DataRow In inputs.ToArray

                Dim rowID As Object = row.Item("ID")

                ' See if this row needs to be retained using the import method as opposed to being merged
                Dim existingRow As DataRow = deleted.FirstOrDefault(Function(x) Equals(x.Item("ID"), rowID))

                ' A row with no cached match is always merged as new. Clean cached rows are
                ' overwritten only when keepChanges is set. Otherwise the merge flag decides.
                If existingRow Is Nothing Then

                    ' Doesn't exist, add it
                    newInputTable.ImportRow(row)
                    inputs.Remove(row)

                ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then

                    ' Exists and is NOT dirty, merge it overwriting the cached values
                    preservedInputTable.ImportRow(row)

                Else

                    ' Exists, and IS dirty OR we don't care about changes in DS
                    newInputTable.ImportRow(row)

                End If
            Next

            ' Merge the inputTable records into ds
            SyncLock Common.ds.Tables(tableName) 'Prevent the table from being modified by another thread
                ' preserveChanges False overwrites the current values of matching cached rows.
                ' MissingSchemaAction.Ignore drops any fetched column the cache lacks.
                If preservedInputTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(preservedInputTable, False, MissingSchemaAction.Ignore)
                ' With keepChanges True, dirty cached rows keep their local current values while
                ' their original version takes the server values. The original RowVersion then
                ' matches the server for the next UpdateInput call.
                If newInputTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(newInputTable, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

            ' If we are preserving local changes, clear the Deleted flag on locally modified inputs that are marked as deleted
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                ' The preserve query has no Deleted = 0 filter, so inputs flagged deleted on the
                ' server can come back. Clearing the flag leaves those rows changed, so the next
                ' save writes Deleted = 0.
                For Each row In From r In Common.ds.Tables(tableName).Rows Where CType(r, DataRow).RowState <> DataRowState.Deleted AndAlso r("Deleted") = True AndAlso modifiedIDs.Contains(r("ID"))

                    row("Deleted") = False

                Next

            End If

        End Sub

        Public Shared Function GetMaxRowVersion(panelID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
        End Function

        Public Shared Function GetInputs(panel As Global.Valvivio.ACU) As IEnumerable(Of Valvivio.Input)

            ' Get all inputs for this panel
            Populate(panel.ID)

            ' The query is deferred, so Input objects are built only when the result is
            ' enumerated.
            Dim inputs = From row In Common.ds.Tables(tableName).Rows _
                                    Where CType(row, DataRow).RowState <> DataRowState.Deleted AndAlso CType(row("Panel_ID"), Guid) = panel.ID _
                                    Select New Valvivio.Input(CType(row, DataRow), panel)

            ' Rows come back ordered by Number.
            Return inputs.OrderBy(Function(x) x.Number)

        End Function

        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName)
        End Function

        Public Shared Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName, True)
        End Sub

        Public Shared Sub AcceptChanges(rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Returns an empty string when offline, when the connection fails or when no input has
        ''' this ID.
        ''' </summary>
        Public Shared Function GetInputName(id As Guid) As String

            ' Return immediately if database is not online to allow form to load offline.  The unlabeled controls will be
            ' handled by the DataCache.DatabaseConnectionChanged event
            If Not DbExtensions.DatabaseState.CanConnect Then Return String.Empty

            Dim retVal = String.Empty

            Using connection As DbConnection = Common.GetNewConnection, _
                command As DbCommand = connection.CreateCommand

                command.CommandText = "SELECT [Name] FROM Input WHERE ID = @ID"
                command.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", id))

                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return String.Empty
                End Try

                Using reader As DbDataReader = command.ExecuteReader

                    If reader.Read Then

                        retVal = reader.Item("Name")

                    End If

                End Using

            End Using

            Return retVal

        End Function

        ''' <summary>
        ''' The caller owns the connection. It must already be open and is left open.
        ''' </summary>
        Public Shared Function GetName(id As Guid, connection As DbConnection) As String

            ' Just try to load it from the database, it must be there if we are preloading it
            Dim retVal As String = String.Empty

            Using command As DbCommand = Common.GetNewCommand(90)

                command.CommandText = "SELECT [Name] FROM Input WHERE ID = @ID"
                command.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, id))
                command.Connection = connection

                Using reader As DbDataReader = command.ExecuteReader

                    If reader.HasRows Then

                        ' If several rows matched, the last name read would win. With no row the
                        ' empty string is returned.
                        While reader.Read
                            retVal = reader.Item("Name")
                        End While

                    End If

                End Using

            End Using

            Return retVal

        End Function

        ' Raises the RowChanged event
        Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            ' A row added with Rows.Add is still in Added state at this point, so local creations
            ' do not raise the event. Only rows added already accepted do.
            If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent RowChanged(sender, e)
        End Sub

        Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

    End Class
End Namespace
