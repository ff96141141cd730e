' Loads, merges and saves auxiliary output records for one panel at a time, keeping the rows in
' ds.Tables(tableName) and wrapping them as Valvivio.AuxiliaryOutput objects. The shared
' constructor builds a single data adapter. Its select command filters by panel and skips
' soft-deleted rows, insert and update run stored procedures, and delete only sets the Deleted
' flag. Populate refreshes the in-memory rows from the database by comparing RowVersion values and
' can keep local edits; GetAuxiliaryOutputs calls it before reading. Save, Add, Delete and
' AcceptChanges hand rows to shared DAL helpers together with this adapter.
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class AuxiliaryOutput
#Region "Local Data"
    ''' <summary>
    ''' Raised from OnRowChanged only for rows that are added while already in the Unchanged state,
    ''' not for rows added locally in the Added state.
    ''' </summary>
    Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)
    Private Shared tableName As String = "AuxiliaryOutput"
    Private Shared table As DataTable
    Friend Shared theAdapter As DbDataAdapter
#End Region

#Region "Create Data Adapter"
    ''' <summary>
    ''' Builds the adapter once, from the shared constructor. Each command is created through
    ''' GetNewCommand(90), and only the select command is given a connection here.
    ''' </summary>
    Private Shared Function CreateAuxiliaryOutputDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim theSelectCommand As DbCommand = GetNewCommand(90)
        Dim theDeleteCommand As DbCommand = GetNewCommand(90)
        Dim theInsertCommand As DbCommand = GetNewCommand(90)
        Dim theUpdateCommand As DbCommand = GetNewCommand(90)
        ' SelectCommand
        With theSelectCommand
            ' Soft-deleted rows (Deleted = 1) never come back from this query, which is why
            ' Populate fetches modified IDs separately.
            .CommandText = "SELECT * FROM AuxiliaryOutput WHERE Panel_ID = @Panel_ID AND Deleted = 0 Order By [Number] ASC"
            .Connection = GetNewConnection()
            .Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        theAdapter.SelectCommand = theSelectCommand
        ' InsertCommand
        With theInsertCommand
            .CommandText = "InsertAuxiliaryOutput"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@OffName", DbDataType.NVarChar, 50, "OffName", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        theAdapter.InsertCommand = theInsertCommand
        ' UpdateCommand
        With theUpdateCommand
            .CommandText = "UpdateAuxiliaryOutput"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@OffName", DbDataType.NVarChar, 50, "OffName", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The key and RowVersion come from the Original row version, so the procedure receives
            ' the values as they were read, not any edited current values.
            .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        theAdapter.UpdateCommand = theUpdateCommand
        ' DeleteCommand
        With theDeleteCommand
            ' Soft delete: the row stays in the database with Deleted = 1, and the select above
            ' then stops returning it.
            .CommandText = "Update AuxiliaryOutput Set Deleted = 1 WHERE ID = @Original_ID"
            .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        theAdapter.DeleteCommand = theDeleteCommand

        Return theAdapter
    End Function
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The adapter is built before the table schema is loaded. The handler is attached to table,
    ''' and OnRowChanged filters what it passes on.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateAuxiliaryOutputDataAdapter()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Brings ds.Tables(tableName) up to date for one panel. It removes rows the server no longer
    ''' returns and merges rows whose RowVersion exceeds the local maximum. With keepChanges, it
    ''' preserves local edits and reloads the IDs in modifiedIDs even when they are soft-deleted on
    ''' the server. If the connection cannot be opened, it logs the error, clears
    ''' DatabaseState.CanConnect and returns without changing anything.
    ''' </summary>
    Public Shared Sub Populate(ByVal panelID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub
        ' Retries the schema load when the constructor could not get columns, and gives up quietly
        ' if that also fails.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Filling a clone keeps the server rows apart from the live table until they are compared
        ' and merged below.
        Dim fillTable As DataTable = ds.Tables(tableName).Clone
        ' The select command and its connection are shared, so setting the parameter, opening,
        ' filling and closing must happen as one locked step.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(fillTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' current data for this Panel
        Dim currentRecords = From r In ds.Tables(tableName)
                             Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Panel_ID"), panelID)

        ' Modified rows that the main select did not return (for example, soft-deleted on the
        ' server) are fetched without the Deleted filter so they are not removed locally. Example:
        ' modifiedIDs = {A, B} with only A in fillTable builds "'B'," and the trailing comma is
        ' cut to give ID IN ('B').
        If keepChanges Then
            If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim sb As New Text.StringBuilder
                For Each ID In modifiedIDs
                    If fillTable.Rows.Find(ID) Is Nothing Then
                        sb.Append(String.Format("'{0}',", ID.ToString))
                    End If
                Next
                If sb.Length > 0 Then
                    sb.Remove(sb.Length - 1, 1)
                    Using conn = GetNewConnection()
                        Using adapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", tableName, panelID, sb.ToString), conn, 90)
                            Try
                                conn.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DatabaseState.CanConnect = False
                                Exit Sub
                            End Try
                            adapter.Fill(fillTable)
                        End Using
                    End Using
                End If
            End If
        End If

        ' remove rows that are no longer present
        SyncLock ds.Tables(tableName)
            ' currentRecords is a deferred query, so ToArray snapshots it before rows are removed.
            ' Rows still in the Added state are kept because they exist only locally. Rows.Remove
            ' detaches them instead of marking them Deleted, so nothing is sent to the database.
            For Each row In currentRecords.ToArray
                If row.RowState <> DataRowState.Added AndAlso fillTable.Rows.Find(row("ID")) Is Nothing Then
                    ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
        End SyncLock

        ' Evaluated after the removal above, so the maximum covers only rows that still exist on
        ' the server or were added locally.
        Dim maxRowVersion As Long = DAL.GetMaxRowVersion(currentRecords)

        ' Only rows newer than anything held locally are merged. Example: with a local maximum of
        ' 500, fetched rows at 400 and 600 give just the 600 row.
        Dim changedRecords = New List(Of DataRow)(From r In fillTable _
                                                 Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        Dim tobeModified As DataTable = ds.Tables(tableName).Clone
        Dim deltaTable As DataTable = ds.Tables(tableName).Clone

        ' The loop runs over a copy because changedRecords is altered inside it. currentRecords is
        ' re-queried for each row.
        For Each changedRow In changedRecords.ToArray
            Dim currentRow As DataRow = (From x In currentRecords _
                                           Where Object.Equals(x("ID"), changedRow("ID"))).FirstOrDefault

            ' A row with no local counterpart is new to this client and is merged as-is.
            If currentRow Is Nothing Then
                tobeModified.ImportRow(changedRow)
                changedRecords.Remove(changedRow)
                Continue For
            End If

            ' With keepChanges, an untouched local row simply takes the server values. An edited
            ' local row goes to tobeModified, where the preserve-changes merge keeps its current
            ' values and takes the server values as its original ones.
            If keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                deltaTable.ImportRow(changedRow)
            Else
                tobeModified.ImportRow(changedRow)
            End If
        Next

        SyncLock ds.Tables(tableName)
            ' only merge if we have rows to merge. Otherwise an exception is thrown in the RID.RID_PROPERTY property which uses this class for its list of outputs
            If deltaTable.Rows.Count > 0 Then
                ' preserveChanges False overwrites these unchanged rows with the server data.
                ds.Tables(tableName).Merge(deltaTable, False, MissingSchemaAction.Ignore)
            End If
            If tobeModified.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(tobeModified, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

        ' Rows the user modified but the server marks as deleted are flagged undeleted again after
        ' the merge. Setting Deleted to False leaves them Modified so a later save writes them
        ' back.
        If keepChanges Then
            If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' get all records so we can see which ones 'Undeleted'
                Dim allRecords = From r In ds.Tables(tableName).Rows
                                 Where r.RowState <> DataRowState.Deleted AndAlso (r("Deleted") = True And modifiedIDs.Contains(r("ID")))
                For Each row In allRecords
                    row("Deleted") = False
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the shared helper for the highest RowVersion among this panel's rows.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Int64
        Return DAL.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    ''' <summary>
    ''' Hits the database on every call through Populate. The query is deferred, so the wrapper
    ''' objects are built, ordered by Number, only when the caller enumerates the result.
    ''' </summary>
    Public Shared Function GetAuxiliaryOutputs(ByVal panel As Global.Valvivio.ACU) As IEnumerable(Of Valvivio.AuxiliaryOutput)
        Populate(panel.ID)
        Dim qOutputs = From row In ds.Tables(tableName).Rows
                        Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Panel_ID"), Guid) = panel.ID
                        Select New Valvivio.AuxiliaryOutput(row, panel)
        Return qOutputs.OrderBy(Function(x) x.Number)
    End Function
#End Region

#Region "Create a new entry"
    ''' <summary>
    ''' Returns a row from the shared helper. Save adds it to the table if it is still detached.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function
#End Region

#Region "Delete an entry"
    Public Shared Sub Delete(ByVal row As DataRow)
        DAL.DeleteRow(row)
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' A detached row that has no Original version has never been in the table, so it is added
    ''' first and reaches the adapter as an Added row to be inserted. A detached row that has an
    ''' Original version is passed on as it is.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        DAL.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' The same rule as the single-row Save, applied to each row before all of them are saved in
    ''' one call.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        DAL.Save(rows, theAdapter, transaction)
    End Sub
#End Region

#Region "Adding of rows"
    Public Shared Sub Add(ByVal row As DataRow)
        DAL.AddRow(row, tableName, True)
    End Sub
#End Region

#Region "Accept changes"
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        DAL.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        DAL.AcceptChanges(rows)
    End Sub
#End Region

#Region "Get AuxiliaryOutput"
    ''' <summary>
    ''' Searches only the rows already in memory and does not call Populate. If no row has the ID,
    ''' qOutputs(0) throws instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetAuxiliaryOutput(ByVal outputID As Guid) As Valvivio.AuxiliaryOutput
        Dim qOutputs = From row In ds.Tables(tableName)
                Where Object.Equals(row("ID"), outputID)
                Select New Valvivio.AuxiliaryOutput(row, CType(row("Panel_ID"), Global.Valvivio.ACU))
        Return qOutputs(0)
    End Function
#End Region

    ''' <summary>
    ''' Reads straight from the database on its own connection, without touching the in-memory
    ''' table. It returns an empty string when the database is marked unreachable, the open fails,
    ''' or no row matches.
    ''' </summary>
    Public Shared Function GetAuxiliaryOutputName(ByVal id As Guid) As String
        If Not DatabaseState.CanConnect Then Return String.Empty
        Using conn = GetNewConnection()
            Using cmd = conn.CreateCommand
                cmd.CommandText = "SELECT [Name] FROM AuxiliaryOutput WHERE ID = @ID"
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return String.Empty
                End Try
                Using reader = cmd.ExecuteReader
                    If reader.Read Then
                        Return CStr(reader("Name"))
                    End If
                    Return String.Empty
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection, which must already be open and is left open. Returns ""
    ''' when no row matches; if several rows were read, the last Name wins.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Dim alarmName As String = ""
        Using cmd = GetNewCommand(90)
            cmd.CommandText = "SELECT [Name] FROM AuxiliaryOutput WHERE ID = @ID"
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            cmd.Connection = connection
            Using dr = cmd.ExecuteReader
                If dr.HasRows Then
                    While dr.Read
                        alarmName = CStr(dr("Name"))
                    End While
                End If
            End Using
        End Using
        Return alarmName
    End Function

    ''' <summary>
    ''' Passes on only additions whose row is already Unchanged at that moment. Locally added rows
    ''' in the Added state and every other row action are ignored.
    ''' </summary>
    Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action <> DataRowAction.Add OrElse e.Row.RowState <> DataRowState.Unchanged Then Exit Sub
        RaiseEvent RowChanged(sender, e)
    End Sub

End Class
End Namespace
