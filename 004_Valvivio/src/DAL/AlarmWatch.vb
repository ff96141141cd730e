' Keeps the AlarmWatch rows of the shared DataSet `ds` in step with the database, one site at a
' time, and writes local edits back. One shared adapter holds a parameterised SELECT by Site_ID,
' stored procedures for insert and update, and a DELETE keyed on Site_ID and RowVersion. Populate
' fetches a site's rows into a scratch copy of the table, drops cached rows the server no longer
' returned, and merges only rows whose RowVersion is newer than the newest cached one. The
' remaining methods hand this table's name or adapter to shared helpers in Common.
Imports System.Data.Common

Namespace DAL

    Friend Class AlarmWatch

        ''' <summary>
        ''' Shared fields initialise in textual order, so this name must be set before the table
        ''' initialiser below reads it.
        ''' </summary>
        Private Shared tableName As String = "AlarmWatch"
        ''' <summary>
        ''' Every call shares this one adapter, so Populate locks its SelectCommand while it sets
        ''' the parameter and uses the connection.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateAlarmWatchDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)


        Private Shared Function CreateAlarmWatchDataAdapter() As DbDataAdapter
            Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

            Dim theCommand As DbCommand = GetNewCommand(90)
            theCommand.CommandText = "SELECT * FROM AlarmWatch WHERE Site_ID = @Site_ID"
            theCommand.Connection = GetNewConnection()
            theCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = theCommand

            Dim insertCommand As DbCommand = GetNewCommand(90)
            insertCommand.CommandText = "InsertAlarmWatch"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Delay", Enums.DbDataType.Int, 4, "Delay", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Direction", Enums.DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ActiveOnly", Enums.DbDataType.Bit, 1, "ActiveOnly", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@NotUsedReader", Enums.DbDataType.Bit, 1, "NotUsedReader", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@IncludeReportSettings", Enums.DbDataType.Bit, 1, "IncludeReportSettings", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.InsertCommand = insertCommand

            Dim updateCommand As DbCommand = GetNewCommand(90)
            updateCommand.CommandText = "UpdateAlarmWatch"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Delay", Enums.DbDataType.Int, 4, "Delay", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Direction", Enums.DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ActiveOnly", Enums.DbDataType.Bit, 1, "ActiveOnly", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@NotUsedReader", Enums.DbDataType.Bit, 1, "NotUsedReader", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@IncludeReportSettings", Enums.DbDataType.Bit, 1, "IncludeReportSettings", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Input_ID", Enums.DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The key and RowVersion come from the Original row version and every other value from
            ' Current, so the procedure receives both the row as it was read and its edited
            ' values.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.UpdateCommand = updateCommand

            Dim deleteCommand As DbCommand = GetNewCommand(90)
            ' The WHERE clause also requires the stored RowVersion to equal the one read, so a row
            ' changed in the database since loading is not removed.
            deleteCommand.CommandText = "DELETE FROM AlarmWatch WHERE Site_ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            theAdapter.DeleteCommand = deleteCommand

            Return theAdapter
        End Function

        ''' <summary>
        ''' Refreshes the cached rows for one site; KeepChanges decides whether local edits survive
        ''' the merge.
        ''' </summary>
        Public Shared Sub Populate(ByVal Site_ID As Guid, Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            Dim maxRowVersion As Long
            If Not DatabaseState.CanConnect Then Exit Sub

            ' An empty column list means the schema was never loaded, so it is loaded now or the
            ' refresh is abandoned.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then Exit Sub
            End If

            ' Clone copies structure and primary key but no rows, so fetched rows stay apart from
            ' the cache until merged and tempTable.Rows.Find below can search by key.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone

            ' Setting the parameter, opening, filling and closing happen under one lock so another
            ' thread cannot swap the Site_ID or close the shared connection mid-fill.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = Site_ID
                Try
                    ' A failed open is logged and sets CanConnect to False, so later calls exit at
                    ' the first check instead of retrying.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            '===========>>Remove: deleted and AcceptChanged (not added) rows, not populated

            Dim allRows = From row As DataRow In ds.Tables(tableName) Where row("Site_ID") = Site_ID Select row


            ' allRows is a deferred query over the cached table, so it is copied with ToArray
            ' before rows are removed from that table. A cached row is dropped when the server
            ' returned no row with its Site_ID, unless it is Added and not yet saved.
            For Each r As DataRow In allRows.ToArray
                If ((tempTable.Rows.Find(r("Site_ID"))) Is Nothing) And (Not (r.RowState = DataRowState.Added)) Then
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(r)
                    End SyncLock
                End If
            Next

            ' Being deferred, allRows is re-evaluated here and sees the table after the removals
            ' above.
            maxRowVersion = Common.GetMaxRowVersion(allRows)

            ' Only fetched rows newer than everything cached are merged. Example: if cached rows
            ' peak at RowVersion 100, a fetched row at 105 passes and one at 100 is skipped.
            Dim changedRows = New List(Of DataRow)(From row As DataRow In tempTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
            Dim unchangedModifiedRows As New List(Of DataRow)

            ' With KeepChanges, a fetched row whose cached counterpart is Unchanged has no local
            ' edits to protect, so it moves to a list merged with preserveChanges False; rows
            ' whose counterpart was edited stay in changedRows and keep their local values.
            If KeepChanges Then
                For Each tempRow In changedRows.ToArray
                    Dim activeRow = allRows.FirstOrDefault(Function(x) x("Site_ID") = tempRow("Site_ID"))

                    If activeRow IsNot Nothing Then
                        If activeRow.RowState = DataRowState.Unchanged Then _
                            unchangedModifiedRows.Add(tempRow) : changedRows.Remove(tempRow)
                    End If
                Next
            End If

            SyncLock ds.Tables(tableName)
                ' Merge with preserveChanges False overwrites cached values; with True the cached
                ' current values stay and only the original version takes the server's.
                ' MissingSchemaAction.Ignore drops fetched columns the cached table lacks.
                If unchangedModifiedRows.Count > 0 Then ds.Merge(unchangedModifiedRows.ToArray, False, MissingSchemaAction.Ignore)
                If changedRows.Count > 0 Then ds.Merge(changedRows.ToArray, KeepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Refreshes the site's rows, then wraps the first cached row for that site; returns
        ''' Nothing if the schema is still absent or the site has no row.
        ''' </summary>
        Public Shared Function GetAlarmWatch(ByVal s As Valvivio.Site) As Valvivio.AlarmWatch
            Populate(s.ID)
            If table.Columns.Count = 0 Then Return Nothing

            Dim alarmWatches = From a As DataRow In ds.Tables(tableName) Where a("Site_ID") = s.ID Select New Valvivio.AlarmWatch(a, s)
            Return alarmWatches.ElementAtOrDefault(0)
        End Function

        Public Shared Function Create(ByVal Site_ID As Guid) As DataRow
            Return CreateRow(tableName, "Site_ID", Site_ID)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' Writes through the adapter built above inside the caller's transaction, so this row
            ' commits or rolls back with other tables.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Function GetMaxRowVersion() As Long
            Return DAL.Common.GetMaxRowVersion(tableName)
        End Function

        Public Shared Function Find(ByVal Name As String) As DataRow
            Return ds.Tables(tableName).Rows.Find(Name)
        End Function

    End Class
End Namespace
