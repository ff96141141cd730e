Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Data access shared by the three access level tables (DoorGroupAccessLevel,
    ''' ElevatorGroupAccessLevel, EPlexGroupAccessLevel). Each holds one row per site, group and
    ''' device (reader, floor or E-Plex door) with the time zone of that group's access there, and
    ''' differs from the others only in its table name and device column. One instance serves each
    ''' table for the whole process.
    ''' </summary>
    Friend Class GroupAccessLevelTable

#Region " Fields "

        Private ReadOnly _tableName As String
        Private ReadOnly _deviceColumn As String
        Private ReadOnly _adapter As DbDataAdapter
        Private ReadOnly _table As DataTable

#End Region

#Region " Constructor "

        Friend Sub New(ByVal tableName As String, ByVal deviceColumn As String)
            _tableName = tableName
            _deviceColumn = deviceColumn
            _adapter = CreateDataAdapter()
            _table = CreateTableAndFillSchema(tableName)
        End Sub

#End Region

#Region " Data Adapter "

        ''' <summary>
        ''' Plain commands on the table, with parameters; the update and delete match the row as
        ''' loaded, RowVersion included, so a row changed elsewhere gives a concurrency error.
        ''' </summary>
        Private Function CreateDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()
            Dim keys As String = String.Format("Site_ID = @Original_Site_ID AND Group_ID = @Original_Group_ID AND [{0}] = @Original_Device_ID", _deviceColumn)

            Dim selectCommand As DbCommand = GetNewCommand(90)
            selectCommand.CommandText = String.Format("SELECT * FROM [{0}] WHERE Site_ID = @Site_ID", _tableName)
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            Dim insertCommand As DbCommand = GetNewCommand(90)
            insertCommand.CommandText = String.Format("INSERT INTO [{0}] (Site_ID, Group_ID, [{1}], TimeZone_ID) VALUES (@Site_ID, @Group_ID, @Device_ID, @TimeZone_ID); " &
                                                      "SELECT [RowVersion] FROM [{0}] WHERE Site_ID = @Site_ID AND Group_ID = @Group_ID AND [{1}] = @Device_ID", _tableName, _deviceColumn)
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Device_ID", Enums.DbDataType.UniqueIdentifier, 16, _deviceColumn, DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            Dim updateCommand As DbCommand = GetNewCommand(90)
            updateCommand.CommandText = String.Format("UPDATE [{0}] SET TimeZone_ID = @TimeZone_ID WHERE {1} AND [RowVersion] = @Original_RowVersion; " &
                                                      "SELECT [RowVersion] FROM [{0}] WHERE {1}", _tableName, keys)
            updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            AddOriginalKeyParameters(updateCommand)
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            Dim deleteCommand As DbCommand = GetNewCommand(90)
            deleteCommand.CommandText = String.Format("DELETE FROM [{0}] WHERE {1} AND [RowVersion] = @Original_RowVersion", _tableName, keys)
            AddOriginalKeyParameters(deleteCommand)
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

        Private Sub AddOriginalKeyParameters(ByVal command As DbCommand)
            command.Parameters.Add(CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Original_Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            command.Parameters.Add(CreateParameter("@Original_Device_ID", Enums.DbDataType.UniqueIdentifier, 16, _deviceColumn, DataRowVersion.Original, False, ParameterDirection.Input))
        End Sub

#End Region

#Region " Populate "

        ''' <summary>
        ''' Brings the site's cached rows in line with the database. Rows gone from it leave the
        ''' cache, except rows added locally and, with keepChanges, rows edited locally: those are
        ''' added anew so that a save writes them again, and are returned. Newer rows are merged;
        ''' with keepChanges local edits survive, without they are dropped. Does nothing while
        ''' CanConnect is False.
        ''' </summary>
        Friend Function Populate(ByVal siteID As Guid, ByVal keepChanges As Boolean) As List(Of DataRow)
            Dim readdedRows As New List(Of DataRow)
            If Not DatabaseState.CanConnect Then Return readdedRows
            If _table.Columns.Count = 0 AndAlso Not FillSchema(_table) Then Return readdedRows

            Dim tempTable As DataTable = ds.Tables(_tableName).Clone()

            SyncLock _adapter.SelectCommand
                _adapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    _adapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return readdedRows
                End Try
                Try
                    _adapter.Fill(tempTable)
                Finally
                    _adapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            SyncLock ds.Tables(_tableName)
                For Each row As DataRow In SiteRows(siteID).ToArray()
                    If row.RowState = DataRowState.Added Then Continue For
                    If tempTable.Rows.Find(KeyOf(row)) IsNot Nothing Then Continue For

                    If keepChanges AndAlso row.RowState = DataRowState.Modified Then
                        Dim copy As DataRow = ds.Tables(_tableName).NewRow()
                        For Each column As DataColumn In ds.Tables(_tableName).Columns
                            If Not column.ReadOnly Then copy(column) = row(column)
                        Next
                        ds.Tables(_tableName).Rows.Remove(row)
                        ds.Tables(_tableName).Rows.Add(copy)
                        readdedRows.Add(copy)
                    Else
                        ds.Tables(_tableName).Rows.Remove(row)
                    End If
                Next

                ds.Tables(_tableName).Merge(tempTable, keepChanges, MissingSchemaAction.Ignore)

                If Not keepChanges Then
                    For Each row As DataRow In SiteRows(siteID).ToArray()
                        If row.RowState = DataRowState.Modified OrElse row.RowState = DataRowState.Deleted Then row.RejectChanges()
                    Next
                End If
            End SyncLock

            Return readdedRows
        End Function

#End Region

#Region " Reads "

        ''' <summary>
        ''' The cached rows of the site, deleted ones included.
        ''' </summary>
        Friend Function SiteRows(ByVal siteID As Guid) As IEnumerable(Of DataRow)
            If _table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
            Return From row As DataRow In ds.Tables(_tableName)
                   Where Object.Equals(row("Site_ID", VersionOf(row)), siteID)
        End Function

        Friend Function Find(ByVal siteID As Guid, ByVal groupID As Guid, ByVal deviceID As Guid) As DataRow
            Return ds.Tables(_tableName).Rows.Find(New Object() {siteID, groupID, deviceID})
        End Function

        Friend Function DeviceID(ByVal row As DataRow) As Guid
            Return CType(row(_deviceColumn, VersionOf(row)), Guid)
        End Function

        Friend Function GetMaxRowVersion(ByVal siteID As Guid) As Long
            Return Common.GetMaxRowVersion(SiteRows(siteID))
        End Function

        Private Function KeyOf(ByVal row As DataRow) As Object()
            Dim version As DataRowVersion = VersionOf(row)
            Return New Object() {row("Site_ID", version), row("Group_ID", version), row(_deviceColumn, version)}
        End Function

        Private Shared Function VersionOf(ByVal row As DataRow) As DataRowVersion
            Return If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        End Function

#End Region

#Region " Writes "

        ''' <summary>
        ''' A new detached row of the table.
        ''' </summary>
        Friend Function Create() As DataRow
            Return CreateRow(_tableName)
        End Function

        Friend Sub Add(ByVal row As DataRow)
            AddRow(row, _tableName, True)
        End Sub

        Friend Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Writes the rows; rows never added to the cache join it first.
        ''' </summary>
        Friend Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached Then AddRow(row, _tableName, True)
            Next
            Common.Save((From row In rows Where row.RowState <> DataRowState.Detached).ToArray(), _adapter, transaction)
        End Sub

        ''' <summary>
        ''' Removes in the database, inside the transaction, every access level to the device.
        ''' </summary>
        Friend Sub DeleteDeviceFromDatabase(ByVal deviceID As Guid, ByVal transaction As DbTransaction)
            Using command As DbCommand = GetNewCommand(String.Format("DELETE FROM [{0}] WHERE [{1}] = @Device_ID", _tableName, _deviceColumn), transaction.Connection, 90)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@Device_ID", Enums.DbDataType.UniqueIdentifier, deviceID))
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Takes the row out of the cache without a pending delete, for rows already removed in
        ''' the database.
        ''' </summary>
        Friend Sub RemoveFromCache(ByVal row As DataRow)
            If row.Table IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then
                SyncLock row.Table
                    row.Table.Rows.Remove(row)
                End SyncLock
            End If
        End Sub

        Friend Sub AcceptChanges(ByVal rows As IEnumerable(Of DataRow))
            Common.AcceptChanges(rows.ToArray())
        End Sub

#End Region

    End Class
End Namespace
