' Keeps a shared in-memory IOCB table, looked up as ds.Tables(tableName), in step with database
' rows for one panel and one type, and runs its saves through a single shared DbDataAdapter. The
' adapter's select reads rows whose Deleted flag is 0, its insert and update call stored
' procedures, and its delete only sets the Deleted flag. Populate fetches into a cloned table,
' removes local rows the fetch no longer holds, and merges rows whose RowVersion is newer than any
' held locally. GetIOCBs refreshes through Populate and then wraps the rows. The name lookups and
' CanManuallyPulse query the database directly and do not touch the cached table.
Imports System.Runtime.InteropServices

Namespace DAL
    Friend Class IOCB

        ''' <summary>
        ''' Declared before table because VB runs shared field initializers in textual order, and
        ''' CreateTableAndFillSchema needs this value already set.
        ''' </summary>
        Private Shared tableName As String = "IOCB"

        ''' <summary>
        ''' VB runs the shared field initializers before this body, so table already exists when the
        ''' handler is attached.
        ''' </summary>
        Shared Sub New()
            AddHandler table.RowChanged, AddressOf OnRowChanged
        End Sub
        ''' <summary>
        ''' Raised only for rows that arrive through an Add action while already in the Unchanged
        ''' state; rows still pending as Added do not raise it.
        ''' </summary>
        Friend Shared Event RowChanged As EventHandler(Of System.Data.DataRowChangeEventArgs)
#Region "Database Definitions"
        ''' <summary>
        ''' One adapter serves every caller, so Populate locks its select command while setting
        ''' parameters and filling.
        ''' </summary>
        Private Shared theAdapter As System.Data.Common.DbDataAdapter = CreateIOCBDataAdapter()
        Private Shared table As System.Data.DataTable = CreateTableAndFillSchema(tableName)
        Private Shared Function CreateIOCBDataAdapter() As System.Data.Common.DbDataAdapter
            Dim adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter()
            Dim cmdSelect As System.Data.Common.DbCommand = Common.GetNewCommand(90)
            Dim cmdInsert As System.Data.Common.DbCommand = Common.GetNewCommand(90)
            Dim cmdUpdate As System.Data.Common.DbCommand = Common.GetNewCommand(90)
            Dim cmdDelete As System.Data.Common.DbCommand = Common.GetNewCommand(90)

            ' Rows with Deleted = 1 never come back from this select, which is how the soft delete
            ' below makes a row vanish on the next Populate.
            cmdSelect.CommandText = "SELECT * FROM IOCB WHERE Panel_ID = @Panel_ID AND Type = @Type AND Deleted = 0 ORDER BY Number"
            ' Only the select command gets a connection here; Populate opens and closes it around
            ' each Fill.
            cmdSelect.Connection = Common.GetNewConnection()
            cmdSelect.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdSelect.Parameters.Add(Common.CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = cmdSelect

            cmdInsert.CommandText = "InsertIOCB"
            cmdInsert.CommandType = CommandType.StoredProcedure
            cmdInsert.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Timer", Enums.DbDataType.Int, 4, "Timer", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdInsert.Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = cmdInsert

            cmdUpdate.CommandText = "UpdateIOCB"
            cmdUpdate.CommandType = CommandType.StoredProcedure
            cmdUpdate.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Timer", Enums.DbDataType.Int, 4, "Timer", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Update also sends the original ID and RowVersion, so the procedure sees the row as
            ' it was loaded; Merge with preserveChanges refreshes these original values.
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            cmdUpdate.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = cmdUpdate

            ' Deletion is soft: it only flags the row, matched on its original ID.
            cmdDelete.CommandText = "Update IOCB Set Deleted = 1 WHERE ID = @Original_ID"
            cmdDelete.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = cmdDelete

            Return adapter
        End Function
#End Region

        ''' <summary>
        ''' Refreshes the cached rows for one panel and type. With keepChanges, rows the user is
        ''' editing keep their current values, and the rows listed in modifiedIDs are fetched even
        ''' when the server has flagged them deleted.
        ''' </summary>
        Public Shared Sub Populate(panelID As Guid, type As Integer, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
            ' Quietly does nothing once an earlier connection failure has cleared CanConnect; the
            ' failure paths below clear it.
            If Not DatabaseState.CanConnect Then Return

            If table.Columns.Count = 0 Then
                ' The schema is loaded lazily; if that fails, nothing is fetched.
                If Not FillSchema(table) Then Return
            End If

            ' Filling a clone leaves the shared table untouched during the read; the clone keeps
            ' the schema and primary key that Rows.Find relies on below.
            Dim localTable = ds.Tables(tableName).Clone
            ' Parameter values, Open, Fill and Close all happen inside one lock because every
            ' thread shares this command.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
                theAdapter.SelectCommand.Parameters("@Type").Value = type
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    ' Returning here releases the lock and leaves the cached rows unchanged.
                    Return
                End Try
                Try
                    theAdapter.Fill(localTable)
                Finally
                    ' Close runs even if Fill throws; the exception still goes to the caller.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' This query is deferred, so each use (ToArray, GetMaxRowVersion, FirstOrDefault)
            ' re-reads the table as it is at that moment, after any removals. Rows in the Deleted
            ' state are skipped because their current values cannot be read.
            Dim localRows = From iocb In ds.Tables(tableName)
                            Where Not iocb.RowState = DataRowState.Deleted AndAlso
                                Equals(iocb("Panel_ID"), panelID) AndAlso
                                iocb("Type") = type

            ' The main select skips flagged rows, so edited IDs it missed are loaded separately.
            ' Example: modifiedIDs {A, B}, fetch returned only A, idList becomes "'B'" and the
            ' second query loads B whatever its Deleted flag.
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim idList As New Text.StringBuilder
                For Each id In modifiedIDs
                    If localTable.Rows.Find(id) Is Nothing Then
                        idList.Append(String.Format("'{0}',", id.ToString))
                    End If
                Next
                If idList.Length > 0 Then
                    ' Drops the trailing comma left by the loop.
                    idList.Remove(idList.Length - 1, 1)
                    ' The IN list and panel ID are Guid.ToString output wrapped in quotes.
                    Using cn = GetNewConnection, _
                        adapter = GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = '{1}' AND ID IN ({2})", _
                                                                 tableName, panelID, idList.ToString), cn, 90)

                        Try
                            cn.Open()
                        Catch ex As Exception
                            LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            ' Returning inside Using still disposes the connection and the
                            ' adapter.
                            Return
                        End Try
                        adapter.Fill(localTable)
                    End Using
                End If
            End If

            'synchronized deletion
            For Each iocb In localRows.ToArray
                ' A local row of this panel and type that is missing from the fetched set is
                ' removed with Rows.Remove rather than Delete, so no pending deletion is left to
                ' save.
                If localTable.Rows.Find(iocb("ID")) Is Nothing Then
                    ' Every write to the shared table is locked on the table itself.
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(iocb)
                    End SyncLock
                End If
            Next

            ' Measured after the removals above. Only fetched rows strictly newer are merged.
            ' Example: local highest 500, fetched 499, 500 and 501, so only 501 is considered.
            Dim lastRowVersion = Common.GetMaxRowVersion(localRows)
            Dim updateRows = New List(Of DataRow)(From iocb In localTable
                                                       Where TimestampOperators.Compare(iocb("RowVersion"), lastRowVersion) > 0)
            Dim changedTable = ds.Tables(tableName).Clone
            Dim unchangedTable = ds.Tables(tableName).Clone
            ' Iterates over a copy because the loop removes items from updateRows.
            For Each importedRow In updateRows.ToArray
                Dim matchingID = importedRow("ID")

                Dim currentRow = localRows.FirstOrDefault(Function(x) Equals(x("ID"), matchingID))
                ' A row not held locally is new and goes straight to changedTable.
                If currentRow Is Nothing Then
                    changedTable.ImportRow(importedRow)
                    updateRows.Remove(importedRow)

                ElseIf keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                    ' With keepChanges, a row the user has not touched is overwritten outright.
                    ' Edited rows fall to the Else branch and merge with preserveChanges, which
                    ' keeps their current values but takes the server's original values.
                    unchangedTable.ImportRow(importedRow)
                Else
                    changedTable.ImportRow(importedRow)
                End If
            Next
            SyncLock ds.Tables(tableName)
                If unchangedTable.Rows.Count > 0 Then
                    ' MissingSchemaAction.Ignore drops any fetched column the cached table lacks.
                    ds.Tables(tableName).Merge(unchangedTable, preserveChanges:=False, missingSchemaAction:=MissingSchemaAction.Ignore)
                End If
                If changedTable.Rows.Count > 0 Then
                    ds.Tables(tableName).Merge(changedTable, preserveChanges:=keepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
                End If
            End SyncLock
            ' Only rows named in modifiedIDs are reset. Writing the column moves an Unchanged row
            ' to Modified, so a later Save sends Deleted = 0 through UpdateIOCB.
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim del = From row In ds.Tables(tableName).Rows.Cast(Of Object)
                          Where CType(row, DataRow).RowState <> DataRowState.Deleted AndAlso
                              (row("Deleted") = True And modifiedIDs.Contains(row("ID")))
                For Each iocb In del
                    'locally deleted records set to true are silently reset to false
                    iocb("Deleted") = False
                Next
            End If
        End Sub

        ''' <summary>
        ''' Counts only rows that have an Original version, so rows added but not yet saved are
        ''' ignored. It matches on the original Panel_ID and Type, so an unsaved edit to either
        ''' column does not move a row between groups.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(panelID As Guid, type As Enums.IOCBType) As Long
            Return Common.GetMaxRowVersion(From row As DataRow In ds.Tables(tableName).Rows.Cast(Of DataRow)()
                                           Where row.HasVersion(DataRowVersion.Original) AndAlso Equals(row("Panel_ID", DataRowVersion.Original), panelID) AndAlso Equals(row("Type", DataRowVersion.Original), CInt(type)))
        End Function

        ''' <summary>
        ''' Returns a deferred query, so each enumeration builds new IOCB wrappers from the table as
        ''' it is then. Sorting by Number happens in memory because merged rows are not kept in
        ''' server order.
        ''' </summary>
        Public Shared Function GetIOCBs(panel As Valvivio.ACU, type As Enums.IOCBType) As IEnumerable(Of Valvivio.IOCB)
            Populate(panel.ID, type)

            Dim iocbs = From iocb In ds.Tables(tableName).Rows.Cast(Of Object)
                         Where CType(iocb, DataRow).RowState <> DataRowState.Deleted AndAlso _
                             CType(iocb("Panel_ID"), Guid) = panel.ID AndAlso _
                             iocb("Type") = type _
                         Select New Valvivio.IOCB(CType(iocb, DataRow), panel)
            Return From iocb In iocbs Order By iocb.Number
        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Both Save overloads hand Common.Save the shared adapter, so the insert, update and
        ''' delete commands built above are the ones used.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub
        Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As System.Data.Common.DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName, True)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub

        '***************** minimal Query methods
        Public Shared Function GetName(id As Guid, connection As System.Data.Common.DbConnection) As String
            ' Runs on the caller's connection and does not open it, so the caller must pass an
            ' open one. Returns an empty string when there is no match; if several rows match, the
            ' last one read wins.
            Dim result = String.Empty
            Dim query = "SELECT [Name] FROM IOCB WHERE ID = @ID"
            Using cmd = GetNewCommand(90)
                cmd.CommandText = query
                cmd.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, id))
                cmd.Connection = connection
                Using reader = cmd.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            result = reader("Name")
                        End While
                    End If
                End Using
            End Using
            Return result
        End Function

        Public Shared Function GetIOCBName(IOCB_ID As Guid) As String
            Dim name As String
            ' Unlike GetName, this checks CanConnect and opens and closes its own connection.
            If Not DatabaseState.CanConnect Then Return String.Empty
            Using cn = GetNewConnection()
                Using cmd = GetNewCommand("SELECT [Name] FROM [IOCB] WHERE [ID] = @ID", cn, 90)
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", IOCB_ID))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return String.Empty
                    End Try
                    ' CloseConnection ties the connection's lifetime to the reader; SingleRow asks
                    ' for one row at most.
                    Using reader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If reader.Read Then
                            name = reader("Name")
                        Else
                            name = String.Empty
                        End If
                    End Using
                End Using
            End Using
            Return name
        End Function
        Public Shared Function CanManuallyPulse(iocb_ID As Guid) As Boolean
            Using cn = GetNewConnection()
                ' True when at least one IOCBRule row has this IOCB as Output_ID with Mode 11.
                ' Unlike GetIOCBName, this does not check CanConnect before trying to open.
                Using cmd = GetNewCommand("SELECT [ID] FROM [IOCBRule] WHERE [Output_ID] = @IOCB_ID AND [Mode] = 11", cn, 90)
                    cmd.Parameters.Add(CreateParameterWithValue("@IOCB_ID", Enums.DbDataType.UniqueIdentifier, 16, "Output_ID", iocb_ID))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ' Logs the exception text, a newline, the stack trace and another newline.
                        LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        ' Returning inside the Using blocks still disposes the reader, which
                        ' closes the connection because of CloseConnection.
                        If reader.HasRows Then Return True
                    End Using
                End Using
            End Using
            Return False
        End Function
        Protected Shared Sub OnRowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)
            ' Passes on only Add notifications whose row is already Unchanged, raising them
            ' through the class's own RowChanged event.
            If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then
                RaiseEvent RowChanged(sender, e)
            End If
        End Sub

    End Class

End Namespace
