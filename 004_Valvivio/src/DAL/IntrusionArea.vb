' Caches intrusion area rows per panel in the shared table `ds.Tables(tableName)`, refreshes that
' cache from the database and builds `Valvivio.IntrusionArea` objects from the cached rows. One
' data adapter is built in the shared constructor and holds a filtered select, stored-procedure
' insert and update commands, and a delete that only sets a flag. `Populate` fills a clone for one
' panel, removes cached rows the server no longer returns, and merges only rows whose row version
' is newer than the cached maximum. The save methods write through the same adapter inside the
' caller's transaction. The direct queries `GetAreaName` and `AllDisarmed` each log and clear
' `DatabaseState.CanConnect` when the connection cannot open.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class IntrusionArea

#Region " Fields "

    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String = "IntrusionArea"
    ''' <summary>
    ''' Built by `Common.CreateTableAndFillSchema`; a zero column count is treated as "schema not
    ''' loaded" by `Populate` and `GetIntrusionAreas`.
    ''' </summary>
    Private Shared table As DataTable

#End Region

    ''' <summary>
    ''' Raised only for the row actions that `OnRowChanged` lets through, never for plain field
    ''' edits.
    ''' </summary>
    Friend Shared Event AreaChanged As EventHandler(Of DataRowChangeEventArgs)

#Region " Methods "

    ''' <summary>
    ''' Runs once before first use of the class; both `RowChanged` and `RowDeleted` go to the same
    ''' handler so deletes are reported too.
    ''' </summary>
    Shared Sub New()

        theAdapter = CreateIntrusionAreaDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
        AddHandler table.RowDeleted, AddressOf OnRowChanged

    End Sub

    ''' <summary>
    ''' Each command gets a 90 timeout; only the select command is given its own connection here.
    ''' </summary>
    Private Shared Function CreateIntrusionAreaDataAdapter() As DbDataAdapter

        Dim da As DbDataAdapter = Common.GetNewDataAdapter()
        Dim selectCmd As DbCommand = Common.GetNewCommand(90)
        Dim insertCmd As DbCommand = Common.GetNewCommand(90)
        Dim updateCmd As DbCommand = Common.GetNewCommand(90)
        Dim deleteCmd As DbCommand = Common.GetNewCommand(90)

        'SELECT Command
        With selectCmd
            ' Flagged rows are excluded, so a flagged area disappears from the next `Populate` as
            ' if removed.
            .CommandText = "SELECT * FROM IntrusionArea WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
            .Connection = Common.GetNewConnection
            .Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        da.SelectCommand = selectCmd

        'INSERT Command
        With insertCmd
            .CommandText = "InsertIntrusionArea"
            .CommandType = CommandType.StoredProcedure
            ' `ID` comes from the row itself, so a new row must already carry its key before it is
            ' saved.
            .Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        da.InsertCommand = insertCmd

        'UPDATE Command
        With updateCmd
            .CommandText = "UpdateIntrusionArea"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' `ID` and `RowVersion` are bound to their `Original` versions, so the procedure
            ' receives the values as loaded rather than as edited.
            .Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        da.UpdateCommand = updateCmd

        'DELETE Command
        With deleteCmd
            ' Rows are never physically deleted; the flag set here is what the select filters on.
            .CommandText = "Update IntrusionArea Set Deleted = 1 WHERE ID = @Original_ID"
            .Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        da.DeleteCommand = deleteCmd

        Return da

    End Function

    ''' <summary>
    ''' With `keepChanges` True, local edits survive the refresh; `modifiedIDs` lists rows the
    ''' caller edited so that they can be recovered even if the server flagged them deleted.
    ''' </summary>
    Public Shared Sub Populate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Both guards exit silently and leave the cache as it was.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso (Not Common.FillSchema(table)) Then Exit Sub

        ' Fill goes into an empty clone so the cache is untouched while the database is read; the
        ' clone keeps the primary key, which `Rows.Find` below relies on.
        Dim filteredTable As DataTable = ds.Tables(tableName).Clone
        'populate table

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            Try
                ' A failed open marks the database unreachable so later calls return early instead
                ' of retrying.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(filteredTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' The query is lazy and runs again on each use, so after the removals below,
        ' `GetMaxRowVersion` and `FirstOrDefault` see only the rows still cached.
        Dim rows As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable.Where(Function(r) (r.RowState <> DataRowState.Deleted) AndAlso Equals(r.Item("Panel_ID"), panelID))

        ' An edited row that the server has since flagged deleted is missing from `filteredTable`;
        ' it is fetched again without the `Deleted` filter so the local edit is not lost.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'deal with changes that were deleted from the db
            Dim missingModIDs As New System.Text.StringBuilder
            For Each modID As Guid In modifiedIDs
                If filteredTable.Rows.Find(modID) Is Nothing Then
                    ' Builds a quoted, comma-separated list, e.g. two IDs give `'a','b',`; the
                    ' trailing comma is trimmed below.
                    missingModIDs.Append(String.Format("'{0}',", modID.ToString))
                End If
            Next
            If missingModIDs.Length > 0 Then
                missingModIDs.Remove(missingModIDs.Length - 1, 1)
                'get the modified data
                Using cn As DbConnection = Common.GetNewConnection, _
                da As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", tableName, panelID, missingModIDs.ToString), cn, 90)
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    da.Fill(filteredTable)
                End Using
            End If
        End If


        'rows that were removed from the filtered collection
        For Each d As DataRow In rows.ToArray
            ' A cached row for this panel that the server did not return is dropped from the
            ' cache; `ToArray` takes a snapshot because removing rows changes what the lazy query
            ' would yield.
            If filteredTable.Rows.Find(d.Item("ID")) Is Nothing Then
                'remove from main table
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(d)
                End SyncLock
            End If
        Next

        'get the max row version from the cached rows
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rows)

        'select rows with rowversions > the stored value
        Dim updatedRows As New List(Of DataRow)(filteredTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r.Item("RowVersion"), maxRowVersion) > 0))

        'separate rows into  (modified and unchanged) and added
        Dim addedRows As DataTable = ds.Tables(tableName).Clone
        ' Rows sent here are merged with `preserveChanges` False, so server values replace the
        ' cached ones outright.
        Dim trackChanges As DataTable = ds.Tables(tableName).Clone

        'iterate through updatedRows and assign to the changes/adds tables
        For Each updatedRow As DataRow In updatedRows.ToArray
            Dim currentID As Object = updatedRow.Item("ID")
            'assign the orig row (may be null if this row was just added)
            Dim origRow As DataRow = rows.FirstOrDefault(Function(x) Equals(x.Item("ID"), currentID))
            If origRow Is Nothing Then
                'rows is added
                addedRows.ImportRow(updatedRow)
                updatedRows.Remove(updatedRow)
            ElseIf keepChanges AndAlso origRow.RowState = DataRowState.Unchanged Then
                trackChanges.ImportRow(updatedRow)
            Else
                addedRows.ImportRow(updatedRow)
            End If
        Next

        ' Both merges run under one lock so other code sees the cache either before or after the
        ' whole refresh.
        SyncLock ds.Tables(tableName)
            'merge updated (unmodified/deleted) rows
            If trackChanges.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(trackChanges, False, MissingSchemaAction.Ignore)
            End If

            'merge fully updated rows
            If addedRows.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(addedRows, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

        ' Edited rows that came back flagged deleted are un-flagged, so the next save writes
        ' `Deleted` False with the user's values.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'catch any modified and deleted items
            Dim deletedModifiedIDs = (From row In ds.Tables(tableName).Rows.Cast(Of Object)() Where row.RowState <> DataRowState.Deleted AndAlso (row("Deleted") = True And modifiedIDs.Contains(row("ID"))))
            For Each d In deletedModifiedIDs
                d("Deleted") = False
            Next
        End If

    End Sub

    ''' <summary>
    ''' Refreshes this panel from the database on every call; the query is deferred, so objects are
    ''' built only when the result is enumerated, and again on each enumeration.
    ''' </summary>
    Public Shared Function GetIntrusionAreas(ByVal panel As Valvivio.Panel) As IEnumerable(Of Valvivio.IntrusionArea)

        Populate(panel.ID)

        'This prevents the app from throwing an exception when a new database is created
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.IntrusionArea)()

        Return (From row As DataRow In ds.Tables(tableName).Rows.Cast(Of Object)() _
            Where row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("Panel_ID") = panel.ID _
            Select New Valvivio.IntrusionArea(row, CType(panel, ICU)))

    End Function

    Public Shared Sub Add(ByVal row As DataRow)

        Common.AddRow(row, tableName, True)

    End Sub

    ''' <summary>
    ''' Looks only in the cache by primary key and returns `Nothing` when the row is not loaded.
    ''' </summary>
    Public Shared Function Find(ByVal partitionID As Guid) As DataRow

        Return ds.Tables(tableName).Rows.Find(New Object() {partitionID})

    End Function

    Public Shared Function Create() As DataRow

        Return Common.CreateRow(tableName)

    End Function

    Public Shared Sub Delete(ByVal row As DataRow)

        'intrusion partition should handle this
        Common.DeleteRow(row)

    End Sub

    ''' <summary>
    ''' A detached row with no `Original` version has never been in a table; it goes through
    ''' `IntrusionPartition.Add` before the adapter sees it.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then

            'make sure the parent row has been saved
            IntrusionPartition.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Applies the same detached-row check to each row, then saves the whole array in one call.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then

                'make sure the parent row has been saved
                IntrusionPartition.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Asks the database for the maximum, unlike `Populate`, which takes it from the cached rows.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long

        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)

    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    ''' <summary>
    ''' Reads straight from the database, not the cache, and has no `Deleted` filter; it returns an
    ''' empty string when the database is unreachable, the open fails or no row matches.
    ''' </summary>
    Public Shared Function GetAreaName(ByVal Partition_ID As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty

        Using cn As DbConnection = Common.GetNewConnection, _
        cmd As DbCommand = Common.GetNewCommand("SELECT [Name] FROM [IntrusionArea] WHERE [ID] = @ID", cn, 90)

            cmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", Partition_ID))

            Try
                cn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return String.Empty
            End Try

            ' `CloseConnection` closes the connection when the reader is disposed; `SingleRow`
            ' reads at most one name.
            Using dr As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                If dr.Read Then
                    Return CStr(dr.Item("Name"))
                Else
                    Return String.Empty
                End If
            End Using

        End Using
    End Function

    ''' <summary>
    ''' An added row counts only when it arrives `Unchanged`, as from `Fill` or `Merge`; a row added
    ''' by code is reported later through `Commit` when its changes are accepted.
    ''' </summary>
    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse _
        e.Action = DataRowAction.Delete OrElse _
        e.Action = DataRowAction.Rollback OrElse _
        e.Action = DataRowAction.Commit Then
            RaiseEvent AreaChanged(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Counts status rows of this panel's areas whose `ArmedStatus` is 652, and returns True only
    ''' when that count is zero; an unreachable database or failed open returns False.
    ''' </summary>
    Public Shared Function AllDisarmed(ByVal panel_ID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Dim sql As String = "SELECT Count(DeviceStatus.ArmedStatus) AS ArmedAreas " & _
                            "FROM DeviceStatus " & _
                            "INNER JOIN IntrusionArea ON IntrusionArea.ID = DeviceStatus.Device_ID " & _
                            "WHERE IntrusionArea.Panel_ID = @Panel_ID " & _
                            "AND DeviceStatus.ArmedStatus = 652 "
        Using cn As DbConnection = Common.GetNewConnection, _
        cmd As DbCommand = Common.GetNewCommand(sql, cn, 90)
            cmd.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", panel_ID))
            Try
                cn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            End Try
            Using dr As DbDataReader = cmd.ExecuteReader()
                ' A `COUNT` query returns one row even when nothing matches, so a count of 0 is
                ' what yields True.
                If dr.HasRows Then
                    If dr.Read AndAlso dr.Item("ArmedAreas") = 0 Then
                        Return True
                    End If
                End If
            End Using
        End Using
        Return False
    End Function

#End Region

End Class
End Namespace
