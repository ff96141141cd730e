' Keeps the video devices of one site in a shared in-memory table, ds.Tables(tableName), and keeps
' that table in step with the database through one shared data adapter built in the shared
' constructor. Populate loads a site's devices into a temporary table and removes local rows the
' server no longer returns. It merges in server rows whose RowVersion is newer than the newest
' local one and raises events for added and removed rows. GetVideoDevices must populate
' SiteVideoDevices before this table, because every site lookup joins the two tables. Save, Delete
' and AcceptChanges pass rows to shared Common helpers through the same adapter.
Imports System.Data.Common
Imports System.Text

Namespace DAL
Friend Class VideoDevice

    Public Sub New()
    End Sub
    
    Private Const tableName As String = "VideoDevice"
    ''' <summary>
    ''' Holds the table returned by CreateTableAndFillSchema; this code reads only its column count,
    ''' to tell whether the schema loaded, while all rows are read and written through
    ''' ds.Tables(tableName).
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Runs once, before any shared member is used, so the adapter and table exist before Populate,
    ''' Save or Delete run.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = CreateTableAndFillSchema(tableName)

    End Sub
    Private Shared theAdapter As DbDataAdapter

#Region " Methods "

    ''' <summary>
    ''' Builds the four commands: a select filtered by site, insert and update stored procedures
    ''' bound to the row's columns, and a delete stored procedure that also takes the acting
    ''' principal.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)

        Dim insertCommand As DbCommand = GetNewCommand(90)

        Dim updateCommand As DbCommand = GetNewCommand(90)

        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' Returns only devices linked to the site through SiteVideoDevices whose Deleted flag is
        ' 0, sorted by name; Populate relies on this to notice devices removed from the site.
        selectCommand.CommandText = "SELECT VideoDevice.* FROM   VideoDevice INNER JOIN SiteVideoDevices ON VideoDevice.ID = SiteVideoDevices.VideoDevice_ID WHERE  SiteVideoDevices.Site_ID = @Site_ID AND VideoDevice.Deleted = 0 ORDER BY VideoDevice.Name"
        selectCommand.Connection = GetNewConnection
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertVideoDevice"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Host", Enums.DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Port", Enums.DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Password", Enums.DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Authentication", Enums.DbDataType.Int, 4, "Authentication", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Settings", Enums.DbDataType.Image, 4, "Settings", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateVideoDevice"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Host", Enums.DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Port", Enums.DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UserName", Enums.DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Password", Enums.DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Authentication", Enums.DbDataType.Int, 4, "Authentication", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Settings", Enums.DbDataType.Image, 4, "Settings", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' These two are bound to DataRowVersion.Original, so the procedure gets the ID and
        ' RowVersion as last loaded from the server, not as edited locally.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteVideoDevice"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' CommandTimeout is in seconds, so deletes may run far longer than the other commands.
        deleteCommand.CommandTimeout = 300
        deleteCommand.Parameters.Add(CreateParameter("@videoDeviceID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Has no source column, so the adapter never fills it from the row; Delete sets its value
        ' before each delete.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter

    End Function

#End Region

#Region " Special Properties "

    ''' <summary>
    ''' Raised by Populate for a server row with a newer RowVersion that has no local row yet for
    ''' the site.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal siteID As Guid)

    ''' <summary>
    ''' Raised by Populate just before a local row is taken out because the site query no longer
    ''' returns it.
    ''' </summary>
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal siteID As Guid)

    ''' <summary>
    ''' Raised for each caller-supplied modified ID that the site query did not return.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(ByVal id As Guid)

#End Region

#Region " Populate "

    ''' <summary>
    ''' Does nothing while DatabaseState.CanConnect is False, and sets it False when a connection
    ''' fails, leaving the local table untouched; with keepChanges, local edits survive the merge.
    ''' </summary>
    Public Shared Sub Populate( _
        ByVal siteID As Guid, _
        Optional ByVal keepChanges As Boolean = False, _
        Optional ByVal modifiedIDs As List(Of Guid) = Nothing _
    )

        If Not DatabaseState.CanConnect Then Exit Sub

        ' A table without columns means the schema never loaded; FillSchema is tried again, and
        ' the refresh is abandoned if it still fails.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        ' Clone copies schema and primary key but no rows, so Fill cannot disturb the shared table
        ' and temp.Rows.Find works by ID.
        Dim temp As DataTable = ds.Tables(tableName).Clone
        ' The select command is shared, so setting @Site_ID, opening, filling and closing are
        ' serialized; two sites refreshing at once cannot swap parameters.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(temp)
            Finally
                ' Closes the connection even when Fill throws; the exception still propagates.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' do an inner join on the site video device table to get all of the video devices for this site
        Dim rows = From row In ds.Tables(tableName) _
                   Join svdRow In ds.Tables("SiteVideoDevices") _
                   On row("ID", System.Data.DataRowVersion.Original) Equals svdRow("VideoDevice_ID", System.Data.DataRowVersion.Original)
        ' Holds the local, undeleted device rows linked to siteID through undeleted link rows,
        ' matched on Original values. Being a deferred query, it runs again on each later use
        ' (ToArray, GetMaxRowVersion, FirstOrDefault), against the table as it is then.
        Dim deletedRows = rows.Where(Function(a) (a.row.RowState <> DataRowState.Deleted AndAlso a.svdRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(a.svdRow.Item("Site_ID"), siteID))).Select(Function(a) a.row)


        ' on with removal of unused rows
        If keepChanges Then

            ' IDs the caller edited locally. Any missing from the site query are reported and then
            ' fetched by ID with no site or Deleted filter, so they stay in temp and survive the
            ' removal loop below.
            If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                'add all of the modified ones back to the temp table
                Dim missing As StringBuilder = New StringBuilder
                For Each modifiedID In modifiedIDs
                    If temp.Rows.Find(modifiedID) Is Nothing Then
                        ' For modifiedIDs {A, B} when temp holds only A, this builds "'B'," and
                        ' raises the event for B alone.
                        missing.Append(String.Format("'{0}',", modifiedID.ToString))
                        RaiseEvent ModifiedRowDeletedEvent(modifiedID)
                    End If
                Next
                If missing.Length > 0 Then
                    ' Drops the trailing comma, so "'A','B'," becomes "'A','B'" inside the IN
                    ' list.
                    missing.Remove(missing.Length - 1, 1)
                    ' Uses its own connection and adapter, disposed by Using, so no lock on the
                    ' shared select command is needed here.
                    Using con As DbConnection = GetNewConnection()
                        Using adp As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM VideoDevice WHERE ID IN ({0})", missing.ToString), _
                                                                       con, 90)
                            Try
                                con.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DatabaseState.CanConnect = False
                                Exit Sub
                            End Try
                            adp.Fill(temp)
                        End Using
                    End Using
                End If
            End If

        End If

        ' get the deleted ids
        For Each del As DataRow In deletedRows.ToArray
            ' the row has been deleted on the server, run through and remove any that are unchanged or deleted locally 
            ' but don't touch the modified ones
            If temp.Rows.Find(del("ID")) Is Nothing Then
                ' Fires while the row is still in the table; Rows.Remove then detaches it outright
                ' rather than marking it Deleted, so it is not queued as a pending delete.
                RaiseEvent RowDeletedEvent(del("ID"), siteID)
                ' The merges below lock the same table object, so a removal and a merge never run
                ' together.
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(del)
                End SyncLock
            End If
        Next

        ' Taken after the removals, so only rows still held for the site count. With local
        ' versions 100 and 105 the max is 105; a server row at 107 is merged and one at 105 is
        ' skipped.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(deletedRows)

        ' first get all of the new ones with respect to the client copy
        Dim rowsToMerge As List(Of DataRow) = New List(Of DataRow)(From r In temp Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
        Dim rowsToAccept As List(Of DataRow) = New List(Of DataRow)
        ' Iterates a copy because rows may be removed from rowsToMerge inside the loop.
        For Each row As DataRow In rowsToMerge.ToArray

            Dim id As Guid = row("ID")
            ' Finds the local row with the same ID; the query is evaluated again on each call.
            Dim original As DataRow = deletedRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))
            ' No local row means a new device. With keepChanges, an untouched local row goes to
            ' rowsToAccept; in every other case the row stays in rowsToMerge.
            If original Is Nothing Then
                ' this is a new row introduced
                RaiseEvent RowAddedEvent(row, siteID)
            ElseIf keepChanges AndAlso original.RowState = DataRowState.Unchanged Then
                rowsToAccept.Add(row)
                rowsToMerge.Remove(row)
            End If
        Next
        ' now it's time to add it in 
        SyncLock ds.Tables(tableName)
            ' Rows in rowsToAccept replace untouched local rows outright (preserveChanges False);
            ' columns absent from the ds table are ignored.
            If rowsToAccept.Count > 0 Then
                ds.Merge(rowsToAccept.ToArray, False, MissingSchemaAction.Ignore)
            End If
            If rowsToMerge.Count > 0 Then
                ' With keepChanges True, Merge keeps the current values of locally edited rows and
                ' updates only their original values; with False, server values overwrite them.
                ds.Merge(rowsToMerge.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

        ' A modified device that was deleted elsewhere can come back through the ID query with
        ' Deleted set; after the merge, this block sets its Deleted back to False.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' if we are called after AcceptChanges is run then the modified rows will 
            ' have been reset back to the unmodified state so we ned to check this

            Dim modifiedRows = From row In ds.Tables(tableName).Rows.Cast(Of Object)() _
                               Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(row("ID")) And row("Deleted") = True)

            ' The rows are late-bound Objects from Cast(Of Object), so RowState and Deleted are
            ' resolved at run time.
            For Each row As DataRow In modifiedRows
                row("Deleted") = False
            Next

        End If

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Refreshes with keepChanges False, so local edits to this site's rows are overwritten. The
    ''' returned sequence is deferred: each enumeration rebuilds the VideoDevice objects from the
    ''' table as it is then.
    ''' </summary>
    Public Overloads Shared Function GetVideoDevices(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.VideoDevice)

        Call JoinSiteVideoDevices.Populate(site.ID, False, False)

        ' Runs after the SiteVideoDevices refresh, because Populate's removal step joins against
        ' that table.
        Call Populate(site.ID)

        ' if we don't find any table info then we are returning nothing caused either by 
        ' no records or lack of permissions
        If table.Columns.Count = 0 OrElse ds.Tables("SiteVideoDevices").Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.VideoDevice)
        End If

        ' do an inner join on the site video device table to get all of the video devices for this site
        Dim rows = From row In ds.Tables(tableName) _
                   Join svdRow In ds.Tables("SiteVideoDevices") _
                   On row("ID", System.Data.DataRowVersion.Original) Equals svdRow("VideoDevice_ID", System.Data.DataRowVersion.Original)
        Return rows.Where(Function(a) (a.row.RowState <> DataRowState.Deleted AndAlso a.svdRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(a.svdRow.Item("Site_ID"), site.ID))) _
                   .Select(Function(a) New Valvivio.VideoDevice(a.row, site))

    End Function

#End Region

#Region " Shared Methods "

    Public Shared Function Create() As DataRow
        ' Passes False for the Deleted column, so a new row does not start out marked as deleted.
        Return CreateRow(tableName, "Deleted", False)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        ' The cast throws InvalidCastException unless the thread's principal is a
        ' ValvivioPrincipal. The value is set on the shared delete command before each delete.
        theAdapter.DeleteCommand.Parameters.Item("@principalID").Value = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
        DeleteRow(row)
    End Sub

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

    Public Shared Function Find(ByVal ID As Guid) As DataRow
        ' Looks up by the table's primary key across every site and returns Nothing when no row
        ' has that ID.
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

#End Region

    ''' <summary>
    ''' Unlike the join in Populate, this one matches on current values and filters only the device
    ''' row's state, not the link row's.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long

        Dim rows = From row In ds.Tables(tableName) _
                   Join svdRow In ds.Tables("SiteVideoDevices") _
                   On row("ID") Equals svdRow("VideoDevice_ID")
        Return Common.GetMaxRowVersion(rows.Where(Function(a) (a.row.RowState <> DataRowState.Deleted AndAlso Object.Equals(a.svdRow.Item("Site_ID"), siteID))).Select(Function(a) a.row))

    End Function

End Class
End Namespace
