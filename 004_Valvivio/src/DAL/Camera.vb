' Keeps the shared dataset's Camera table in step with the database one video device at a time,
' and sends inserts, updates and deletes through one shared data adapter. The shared field
' initializer builds the adapter before the Shared Sub New body loads the table schema. Populate
' fills a scratch clone with the device's rows, drops local rows the database no longer returns,
' and merges only rows whose RowVersion is newer than the local maximum, raising events as rows
' appear or vanish. GetCameras refreshes through Populate and then wraps the remaining rows.
' Common.ds is shared by all callers, so reads and writes lock on the table object or the select
' command.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Linq
Imports Valvivio.Enums
Imports System.Data

Namespace DAL
Friend Class Camera
    ''' <summary>
    ''' Raised for each database row that has no local counterpart, before that row is merged in.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised with the ID of an unsaved-free local row just before it is removed because the
    ''' database no longer returns it.
    ''' </summary>
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised with a detached copy of a row the caller listed as modified that the database no
    ''' longer holds, so the handler still has its values.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(row As DataRow)

    Private Const tableName As String = "Camera"
    ''' <summary>
    ''' Schema-only table built once; a column count of zero means the schema load failed, which
    ''' Populate and GetCameras both check.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter serves every caller; Populate locks on its select command because the parameter
    ''' value and connection are shared.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter
        Dim selectStoredProc As DbCommand
        Dim deleteStoredProc As DbCommand
        Dim insertStoredProc As DbCommand
        Dim updateStoredProc As DbCommand

        adapter = Common.GetNewDataAdapter()
        selectStoredProc = Common.GetNewCommand(90)
        insertStoredProc = Common.GetNewCommand(90)
        updateStoredProc = Common.GetNewCommand(90)
        deleteStoredProc = Common.GetNewCommand(90)

        ' Selects one device's cameras, ordered by Number; the device ID is set on each Populate
        ' call.
        selectStoredProc.CommandText = "SELECT * FROM Camera WHERE VideoDevice_ID = @VideoDevice_ID Order By [Number] ASC"
        selectStoredProc.Connection = Common.GetNewConnection
        selectStoredProc.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectStoredProc

        insertStoredProc.CommandText = "InsertCamera"
        insertStoredProc.CommandType = CommandType.StoredProcedure
        insertStoredProc.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@Location", DbDataType.NVarChar, 50, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertStoredProc.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertStoredProc

        updateStoredProc.CommandText = "UpdateCamera"
        updateStoredProc.CommandType = CommandType.StoredProcedure
        updateStoredProc.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Location", DbDataType.NVarChar, 50, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update identifies the row by its ID and RowVersion as last loaded, not as edited.
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateStoredProc.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateStoredProc

        deleteStoredProc.CommandText = "sp_deleteCamera"
        deleteStoredProc.CommandType = CommandType.StoredProcedure
        ' Uses the Original version because the current values of a deleted row cannot be read.
        deleteStoredProc.Parameters.Add(Common.CreateParameter("@cameraID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteStoredProc

        Return adapter
    End Function


    'Add cameras to the dataset
    Public Shared Sub Populate(ByVal videoDeviceID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Does nothing while the database is flagged unreachable; a failed open below sets that
        ' flag, so later calls stay no-ops until it is reset elsewhere.
        If DbExtensions.DatabaseState.CanConnect Then
            If table.Columns.Count = 0 Then
                ' Retries the schema load if it failed in the static constructor.
                If Not Common.FillSchema(table) Then : Return : End If
            End If
            ' Clone copies schema and primary key only, which the dt.Rows.Find calls below rely
            ' on.
            Dim dt As DataTable = Common.ds.Tables(tableName).Clone
            ' Open connection.
            SyncLock theAdapter.SelectCommand
                ' Setting the parameter and filling must happen under one lock, or two callers
                ' could read each other's device rows.
                theAdapter.SelectCommand.Parameters("@VideoDevice_ID").Value = videoDeviceID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try
                ' Get changes in database.
                Try
                    theAdapter.Fill(dt)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Deferred query: each enumeration re-reads the table, so after the removals below,
            ' later uses see only the rows that remain.
            Dim rowCollection = From row In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("VideoDevice_ID"), videoDeviceID)
            'Get rows that were deleted by user before this refresh in case the delete fails
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' Keeps only the caller's modified rows that the database fill did not return.
                Dim modifiedRows = rowCollection.Where(Function(r) modifiedIDs.Contains(CType(r("ID"), Guid))).ToArray
                For Each modifiedRow In modifiedRows
                    If dt.Rows.Find(modifiedRow("ID")) Is Nothing Then
                        ' Copied into a new row so the handler keeps the values after the original
                        ' is removed below.
                        Dim userRow As DataRow = Common.ds.Tables(tableName).NewRow
                        For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                            userRow(column) = modifiedRow(column)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(userRow)
                    End If
                Next
            End If
            ' ToArray takes a snapshot because removing rows while enumerating the live query
            ' would break the enumeration; Added rows are kept since they are not saved yet.
            For Each row As DataRow In rowCollection.ToArray()
                If dt.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
                    SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Example: local rows with RowVersion up to 500 and fetched rows at 480, 500 and 520
            ' leave only the 520 row in rowList.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowCollection)
            Dim rowList As New List(Of DataRow)(From r As DataRow In dt Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

            Dim DontMerge As New List(Of DataRow)
            For Each r As DataRow In rowList.ToArray
                Dim rowID As Guid = CType(r("ID"), Guid)
                ' Nothing here means the row is new to this device locally.
                Dim row = rowCollection.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))
                'Only merge in rows that exist in the database perspective or if the local row is not in modified state
                If row Is Nothing Then
                    RaiseEvent RowAddedEvent(r, New EventArgs)
                ElseIf keepChanges AndAlso row.RowState = DataRowState.Unchanged Then
                    DontMerge.Add(r)
                    ' Removal here keeps the row out of the second merge, so it is merged only
                    ' once, with preserveChanges off.
                    rowList.Remove(r) 'REMOVE THE ROW HERE SO IT DOESN'T EVER GET BACK IN
                End If
            Next

            ' Both merges run under the same table lock used by the removals above.
            SyncLock Common.ds.Tables(tableName)
                If DontMerge.Count > 0 Then
                    'MERGE IN ROWS THAT HAVE NOT CHANGED LOCALLY
                    Common.ds.Merge(DontMerge.ToArray, False, MissingSchemaAction.Ignore)
                End If
                'Only merge in the tostate rows (Modified rows we are keeping)
                If rowList.Count > 0 Then
                    Common.ds.Merge(rowList.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End If
    End Sub

    Public Shared Function GetCameras(ByVal videoDevice As Global.Valvivio.VideoDevice) As Generic.IEnumerable(Of Valvivio.Camera)
        If DbExtensions.DatabaseState.CanConnect Then
            ' Refreshes from the database first, so every call costs a query for the device.
            Populate(videoDevice.ID)

            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Valvivio.Camera)
            Else
                ' Deferred query: Camera objects are built on enumeration, and each enumeration
                ' reads the table as it is then and builds new objects.
                Dim cameras = From row As DataRow In Common.ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso CType(row("VideoDevice_ID"), Guid) = videoDevice.ID Select New Valvivio.Camera(row, videoDevice)
                Return cameras
            End If
        Else
            Return Enumerable.Empty(Of Valvivio.Camera)
        End If
    End Function

    Public Shared Function Create() As DataRow
        ' Returns a new row from Common, not yet added to the table; pass it to Add.
        Return Common.CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        Common.AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Writes through the shared adapter, so the insert, update and delete commands built above
        ' are the ones used.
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

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Looks up by the table's primary key across all devices; returns Nothing when the ID is
        ' absent.
        Return Common.ds.Tables(tableName).Rows.Find(id)
    End Function

    Public Shared Function GetMaxRowVersion(ByVal videodeviceID As Guid) As Long
        ' Highest RowVersion held locally for one device, the same bound Populate uses to pick
        ' newer rows.
        Return Common.GetMaxRowVersion(tableName, "VideoDevice_ID", videodeviceID)
    End Function

End Class
End Namespace
