Imports System.Collections.ObjectModel
Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Shared data access for the time zones (schedules) of the installation: one adapter, one
    ''' cached table and one set of events serve the whole process. The three built-in time zones
    ''' (No Access, 24 hours and Always) are rows of the table like any other, under fixed IDs.
    ''' </summary>
    Friend Class TimeZone

#Region " Built-in Time Zones "

        ''' <summary>
        ''' No access at any time; devices without a time zone of their own point here.
        ''' </summary>
        Public Shared ReadOnly NATimeZoneID As New Guid("846e966e-0000-0000-0000-0000846e966e")

        ''' <summary>
        ''' On 24 hours a day.
        ''' </summary>
        Public Shared ReadOnly AllDayTimeZoneID As New Guid("846e966e-2400-2400-2400-2400846e966e")

        ''' <summary>
        ''' On at all times, for E-Plex locks.
        ''' </summary>
        Public Shared ReadOnly AlwaysTimeZoneID As New Guid("846e966e-2401-2401-2401-2401846e966e")

#End Region

#Region " Events "

        ''' <summary>
        ''' Raised once per time zone found new in the database, with the row as held in the local
        ''' DataSet.
        ''' </summary>
        Public Shared Event TimeZoneAdded(ByVal row As DataRow)

        ''' <summary>
        ''' Raised once per time zone that is no longer in the database, before its row leaves the
        ''' local DataSet.
        ''' </summary>
        Public Shared Event TimeZoneDeleted(ByVal id As Guid)

#End Region

#Region " Fields "

        Private Shared ReadOnly tableName As String = "TimeZone"

        Private Shared theAdapter As DbDataAdapter = CreateTimeZoneDataAdapter()

        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

#End Region

#Region " Data Adapter "

        Private Shared Function CreateTimeZoneDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            selectCommand.CommandText = "SELECT * FROM TimeZone WHERE Deleted = 0"
            selectCommand.Connection = GetNewConnection()
            adapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertTimeZone"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@GlobalMessage", Enums.DbDataType.Bit, 1, "GlobalMessage", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateTimeZone"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@GlobalMessage", Enums.DbDataType.Bit, 1, "GlobalMessage", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update matches the original ID and RowVersion, so a row changed elsewhere since it
            ' was loaded matches nothing and the adapter reports a concurrency error.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            deleteCommand.CommandText = "sp_deleteTimeZone"
            deleteCommand.CommandType = CommandType.StoredProcedure
            deleteCommand.CommandTimeout = 300
            deleteCommand.Parameters.Add(CreateParameter("@timeZoneID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Set in Delete from the current principal just before each delete.
            deleteCommand.Parameters.Add(CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

#End Region

#Region " Populate "

        ''' <summary>
        ''' Brings the cached table in line with the database: time zones gone from it raise
        ''' TimeZoneDeleted and leave the table, new ones join it and raise TimeZoneAdded, and rows
        ''' newer than the newest cached RowVersion are merged. With keepChanges, rows with local
        ''' edits keep them, and the IDs in modifiedIDs are kept even when the database dropped
        ''' them, so that a save writes them back. Does nothing while CanConnect is False.
        ''' </summary>
        Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            ' The adapter and its connection are shared by every caller.
            SyncLock theAdapter
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deferred: each use sees the removals made before it.
            Dim rows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted

            Dim keptIDs As New List(Of Guid)
            If keepChanges AndAlso modifiedIDs IsNot Nothing Then keptIDs.AddRange(modifiedIDs)

            For Each row As DataRow In rows.ToArray()
                ' Rows added locally and not yet saved are not in the database yet.
                If row.RowState <> DataRowState.Added AndAlso tempTable.Rows.Find(row("ID")) Is Nothing AndAlso Not keptIDs.Contains(CType(row("ID"), Guid)) Then
                    RaiseEvent TimeZoneDeleted(CType(row("ID"), Guid))
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            Dim maxRowVersion As Long = Common.GetMaxRowVersion(rows)

            Dim updatedRows As DataTable = ds.Tables(tableName).Clone()
            Dim holdRows As DataTable = ds.Tables(tableName).Clone()
            Dim addedIDs As New List(Of Object)

            For Each row As DataRow In tempTable.Rows
                If TimestampOperators.Compare(row("RowVersion"), maxRowVersion) <= 0 AndAlso ds.Tables(tableName).Rows.Find(row("ID")) IsNot Nothing Then Continue For

                Dim localRow As DataRow = ds.Tables(tableName).Rows.Find(row("ID"))
                If localRow Is Nothing Then
                    ds.Tables(tableName).ImportRow(row)
                    addedIDs.Add(row("ID"))
                ElseIf keepChanges AndAlso localRow.RowState = DataRowState.Unchanged Then
                    holdRows.ImportRow(row)
                Else
                    updatedRows.ImportRow(row)
                End If
            Next

            SyncLock ds.Tables(tableName)
                If holdRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(holdRows, False, MissingSchemaAction.Ignore)
                ' With keepChanges the local values of edited rows survive and the database values
                ' become their originals.
                If updatedRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(updatedRows, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

            For Each id As Object In addedIDs
                RaiseEvent TimeZoneAdded(ds.Tables(tableName).Rows.Find(id))
            Next
        End Sub

        ''' <summary>
        ''' Reloads one time zone. A time zone no longer in the database raises TimeZoneDeleted
        ''' unless keepChanges and wasModified ask to keep the local copy. Otherwise the database
        ''' values are merged; they replace the local ones unless keepChanges and wasModified are
        ''' both set.
        ''' </summary>
        Public Shared Sub RefreshTimeZone(ByVal timeZoneID As Guid, ByVal keepChanges As Boolean, ByVal wasModified As Boolean)
            If Not DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Exit Sub
                Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM TimeZone WHERE ID = @ID AND Deleted = 0", connection, 90)
                    adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                    adapter.Fill(tempTable)
                End Using
            End Using

            Dim keepLocal As Boolean = keepChanges AndAlso wasModified
            Dim localRow As DataRow = ds.Tables(tableName).Rows.Find(timeZoneID)

            If tempTable.Rows.Count = 0 Then
                If Not keepLocal AndAlso localRow IsNot Nothing AndAlso localRow.RowState <> DataRowState.Added Then
                    RaiseEvent TimeZoneDeleted(timeZoneID)
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(localRow)
                    End SyncLock
                End If
                Exit Sub
            End If

            SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Merge(tempTable, keepLocal, MissingSchemaAction.Ignore)
                If Not keepLocal Then
                    localRow = ds.Tables(tableName).Rows.Find(timeZoneID)
                    If localRow.RowState = DataRowState.Modified Then localRow.RejectChanges()
                End If
            End SyncLock
        End Sub

#End Region

#Region " Reads "

        ''' <summary>
        ''' Every time zone of the installation, the built-in ones included, after a reload.
        ''' </summary>
        Public Shared Function GetTimeZones() As IEnumerable(Of Valvivio.TimeZone)
            Populate()

            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.TimeZone)()

            Return (From row As DataRow In ds.Tables(tableName)
                    Where row.RowState <> DataRowState.Deleted
                    Select New Valvivio.TimeZone(row)).ToList()
        End Function

        Public Shared Function GetNATimeZone() As Valvivio.TimeZone
            Return GetBuiltInTimeZone(NATimeZoneID)
        End Function

        Public Shared Function Get24HourTimeZone() As Valvivio.TimeZone
            Return GetBuiltInTimeZone(AllDayTimeZoneID)
        End Function

        Public Shared Function GetAlwaysTimeZone() As Valvivio.TimeZone
            Return GetBuiltInTimeZone(AlwaysTimeZoneID)
        End Function

        ''' <summary>
        ''' The built-in time zone with this ID, loading the table when it is not cached yet.
        ''' Nothing while its row cannot be had.
        ''' </summary>
        Private Shared Function GetBuiltInTimeZone(ByVal id As Guid) As Valvivio.TimeZone
            If table.Columns.Count = 0 OrElse Find(id) Is Nothing Then Populate()
            If table.Columns.Count = 0 Then Return Nothing

            Dim row As DataRow = Find(id)
            If row Is Nothing Then Return Nothing
            Return New Valvivio.TimeZone(row)
        End Function

        Public Shared Function Find(ByVal id As Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(id)
        End Function

        ''' <summary>
        ''' The kinds of object that use the time zone (Door, Reader, DoorGroupAccessLevel...), as
        ''' sp_getTimeZoneReferences lists them. Empty while the database cannot be reached.
        ''' </summary>
        Public Shared Function GetReferences(ByVal timeZoneID As Guid) As ObservableCollection(Of String)
            Dim references As New ObservableCollection(Of String)
            If Not DatabaseState.CanConnect Then Return references

            Dim result As Object

            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Return references
                Using command As DbCommand = GetNewCommand("sp_getTimeZoneReferences", connection, 90)
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.Add(CreateParameterWithValue("@tzID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                    command.Parameters.Add(CreateParameter("@retVal", Enums.DbDataType.NVarChar, 2000, "", DataRowVersion.Current, True, ParameterDirection.Output))
                    command.ExecuteNonQuery()
                    result = command.Parameters("@retVal").Value
                End Using
            End Using

            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                For Each reference As String In CStr(result).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    references.Add(reference)
                Next
            End If

            Return references
        End Function

        ''' <summary>
        ''' True when the database holds the time zone marked deleted. A time zone never saved is
        ''' not in the database and gives False.
        ''' </summary>
        Public Shared Function TimeZoneHasBeenDeleted(ByVal timeZoneID As Guid) As Boolean
            If Not DatabaseState.CanConnect Then Return False

            Dim deleted As Object

            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Return False
                Using command As DbCommand = GetNewCommand("SELECT Deleted FROM TimeZone WHERE ID = @ID", connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                    deleted = command.ExecuteScalar()
                End Using
            End Using

            Return deleted IsNot Nothing AndAlso Not IsDBNull(deleted) AndAlso CBool(deleted)
        End Function

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

#End Region

#Region " Writes "

        ''' <summary>
        ''' A new detached row; Deleted is set because the column allows no NULL.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName, "Deleted", False)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName, True)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            ' DirectCast throws when the current principal is not a ValvivioPrincipal.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

#End Region

    End Class
End Namespace
