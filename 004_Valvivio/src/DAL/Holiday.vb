' Keeps the shared in-memory Holiday table (Common.ds.Tables("Holiday")) in step with the database
' and writes its changes back. A shared data adapter is built once when the class is first used
' and maps rows to stored procedures for insert, update and delete; Save, Delete and AcceptChanges
' hand rows to Common helpers along with that adapter. Populate reloads either the master holidays
' or one site's holidays. It drops local rows the server no longer returns and merges server rows
' whose RowVersion is newer than the highest local one, raising shared events as rows appear or
' vanish. Delete stamps the current principal onto the shared adapter, so that value travels with
' the next delete the adapter executes.
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq

Namespace DAL
    Friend Class Holiday

        ''' <summary>
        ''' Raised by Populate with the ID of a local row just before that row is removed because
        ''' the server query no longer returned it.
        ''' </summary>
        Public Shared Event HolidayDeleted(ByVal id As Guid, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised by Populate with the fetched server row, before import, when no matching row
        ''' exists locally.
        ''' </summary>
        Public Shared Event HolidayAdded(ByVal id As DataRow, ByVal e As EventArgs)
        ''' <summary>
        ''' Raised by Populate for a locally modified row listed in modifiedIDs whose server copy is
        ''' missing or has Deleted set; the row itself is left in the table.
        ''' </summary>
        Public Shared Event ModifiedHolidayRemoved(ByVal row As DataRow)

        Shared tableName As String = "Holiday"
        ''' <summary>
        ''' Schema-only table used to check that the Holiday schema could be read; Populate retries
        ''' Common.FillSchema while it has no columns and gives up when that fails.
        ''' </summary>
        Shared table As DataTable
        Shared theAdapter As DbDataAdapter = CreateMasterHolidayDataAdapter()


        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' The select command returns only non-deleted master holidays ordered by date, and insert
        ''' and update send every column from the row's current values. Update and delete locate the
        ''' stored row through original-version values. The Recurrence parameters differ from the
        ''' rest only in passing True for the same argument.
        ''' </summary>
        Private Shared Function CreateMasterHolidayDataAdapter() As DbDataAdapter
            Dim daAdapter As DbDataAdapter
            Dim daSelectCmd As DbCommand, _
                daInsertCmd As DbCommand, _
                daDeleteCmd As DbCommand, _
                daUpdateCmd As DbCommand

            daAdapter = Common.GetNewDataAdapter()

            daSelectCmd = Common.GetNewCommand(90)
            daInsertCmd = Common.GetNewCommand(90)
            daUpdateCmd = Common.GetNewCommand(90)
            daDeleteCmd = Common.GetNewCommand(90)

            daSelectCmd.CommandText = "SELECT * FROM Holiday WHERE IsMaster = 1 AND Deleted = 0 ORDER BY HolidayDate"
            daSelectCmd.Connection = Common.GetNewConnection

            daAdapter.SelectCommand = daSelectCmd

            daInsertCmd.CommandText = "InsertMasterHoliday"
            daInsertCmd.CommandType = CommandType.StoredProcedure

            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@IsMaster", DbDataType.Bit, 1, "IsMaster", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@HolidayDate", DbDataType.DateTime, 8, "HolidayDate", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@RecurrenceMode", DbDataType.Int, 4, "RecurrenceMode", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@RecurrenceMonth", DbDataType.Int, 4, "RecurrenceMonth", DataRowVersion.Current, True, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@RecurrenceWeek", DbDataType.Int, 4, "RecurrenceWeek", DataRowVersion.Current, True, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@RecurrenceDay", DbDataType.Int, 4, "RecurrenceDay", DataRowVersion.Current, True, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            daInsertCmd.Parameters.Add(
                Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

            daAdapter.InsertCommand = daInsertCmd

            daUpdateCmd.CommandText = "UpdateMasterHoliday"
            daUpdateCmd.CommandType = CommandType.StoredProcedure

            daUpdateCmd.Parameters.Add(Common.CreateParameter("@IsMaster", DbDataType.Bit, 1, "IsMaster", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@HolidayDate", DbDataType.DateTime, 8, "HolidayDate", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@RecurrenceMode", DbDataType.Int, 4, "RecurrenceMode", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@RecurrenceMonth", DbDataType.Int, 4, "RecurrenceMonth", DataRowVersion.Current, True, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@RecurrenceWeek", DbDataType.Int, 4, "RecurrenceWeek", DataRowVersion.Current, True, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@RecurrenceDay", DbDataType.Int, 4, "RecurrenceDay", DataRowVersion.Current, True, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

            ' Original versions are used so the stored procedure receives the ID and RowVersion as
            ' they were last loaded or accepted, not any local edit to them.
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            daUpdateCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            daAdapter.UpdateCommand = daUpdateCmd

            daDeleteCmd.CommandText = "sp_deleteHoliday"
            daDeleteCmd.CommandType = CommandType.StoredProcedure
            ' Deletes get 300 seconds instead of the 90 used by the other commands.
            daDeleteCmd.CommandTimeout = 300
            daDeleteCmd.Parameters.Add(Common.CreateParameter("@holidayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Has no source column, so the adapter never fills it from the row; Delete sets its
            ' value before each delete.
            daDeleteCmd.Parameters.Add(Common.CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))

            daAdapter.DeleteCommand = daDeleteCmd

            Return daAdapter
        End Function

        ''' <summary>
        ''' With site Nothing this refreshes master holidays, otherwise the holidays linked to that
        ''' site through SiteHolidays. keepChanges together with modifiedIDs protects rows the
        ''' caller has edited locally from being removed or overwritten.
        ''' </summary>
        Public Shared Sub Populate(ByVal site As Valvivio.Site, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' Any connection failure below clears this flag, so every later call returns at once
            ' until other code sets it again.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

            If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Exit Sub

            ' Clone copies the schema including the primary key, which the Rows.Find calls below
            ' rely on.
            Dim ids As List(Of DataRow), idTable As DataTable = Common.ds.Tables(tableName).Clone
            Dim existingRows As IEnumerable(Of DataRow)

            Using cn = Common.GetNewConnection
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Using cmd = Common.GetNewCommand(90)
                    cmd.Connection = cn

                    If site Is Nothing Then
                        ' Same query as the shared adapter's select command.
                        cmd.CommandText = "SELECT * FROM Holiday WHERE IsMaster = 1 AND Deleted = 0 ORDER BY HolidayDate"
                    Else
                        cmd.CommandText = "SELECT Holiday.* FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 ORDER BY Holiday.HolidayDate"
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))
                    End If

                    Using da = Common.GetNewDataAdapter(cmd, 90)

                        da.Fill(idTable)
                    End Using
                End Using
            End Using

            ' The LINQ query is deferred and re-runs on each enumeration. Rows removed in the loop
            ' below therefore drop out of the later version and lookup steps, and the loops
            ' snapshot it with ToArray because they change the table.
            If site Is Nothing Then
                existingRows = From r As DataRow In Common.ds.Tables(tableName) _
                        Where r.RowState <> DataRowState.Deleted AndAlso r("IsMaster") = True _
                        Select r
            Else
                existingRows = From holidayRow In Common.ds.Tables(tableName).AsEnumerable() _
                            Where holidayRow.RowState <> DataRowState.Deleted _
                            Join siteHolidaysRow In Common.ds.Tables("SiteHolidays").AsEnumerable() _
                            On holidayRow("ID") Equals If(siteHolidaysRow.HasVersion(DataRowVersion.Original), siteHolidaysRow("Holiday_ID", DataRowVersion.Original), siteHolidaysRow("Holiday_ID")) _
                            Where Not siteHolidaysRow.RowState = DataRowState.Deleted AndAlso _
                            Equals(siteHolidaysRow("Site_ID"), site.ID) _
                            Select holidayRow
            End If

            ' Modified rows the main query did not return, such as those soft-deleted on the
            ' server or unlinked from the site, are fetched by ID so their server state can be
            ' checked.
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim missingRows As New Text.StringBuilder
                For Each id In modifiedIDs
                    If idTable.Rows.Find(id) Is Nothing Then
                        missingRows.Append(String.Format("'{0}',", id.ToString))
                    End If
                Next

                If (missingRows.Length > 0) Then
                    ' Strips the trailing comma, e.g. "'a','b'," becomes "'a','b'" for the IN
                    ' list.
                    missingRows.Remove(missingRows.Length - 1, 1)

                    Using cn = Common.GetNewConnection
                        ' The IN list is built from Guid strings, each wrapped in quotes.
                        Using da = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE ID IN ({1})", tableName, missingRows.ToString), cn, 90)
                            Try
                                cn.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DbExtensions.DatabaseState.CanConnect = False
                                Exit Sub
                            End Try
                            da.Fill(idTable)
                        End Using
                    End Using
                End If

                ' A modified local row is reported when the server has no row for it or the server
                ' row has Deleted set.
                Dim modifiedDeleted = (From r In existingRows Where (modifiedIDs.Contains(r("ID"))))
                For Each row In modifiedDeleted.ToArray
                    Dim idRow = idTable.Rows.Find(row("ID"))
                    If idRow Is Nothing OrElse idRow("Deleted") = True Then
                        RaiseEvent ModifiedHolidayRemoved(row)
                    End If
                Next
            End If

            For Each row In existingRows.ToArray
                ' Rows added locally and not yet saved are never removed here, since the server
                ' cannot have returned them. Both conditions are always evaluated because And does
                ' not short-circuit.
                If idTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    ' Rows the caller reports as modified are kept even when the server did not
                    ' return them.
                    If Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count <> 0 Then
                        If modifiedIDs.Contains(row("ID")) Then
                            Continue For
                        End If
                    End If
                    RaiseEvent HolidayDeleted(row("ID"), New EventArgs)
                    SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Only server rows newer than anything held locally are merged. For example, with a
            ' local maximum of 500, server rows at 480 and 510 leave only the 510 row.
            Dim maxDataVersion = Common.GetMaxRowVersion(existingRows)

            ids = New List(Of DataRow)(idTable.AsEnumerable().Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxDataVersion) > 0))

            Dim updateTable = Common.ds.Tables(tableName).Clone
            Dim insertTable = Common.ds.Tables(tableName).Clone

            ' ToArray is needed because the loop removes new rows from ids.
            For Each row In ids.ToArray
                Dim tempID = row("ID")
                Dim existingIDRow = existingRows.FirstOrDefault(Function(x) Equals(x("ID"), tempID))
                If existingIDRow Is Nothing Then
                    RaiseEvent HolidayAdded(row, New EventArgs)
                    insertTable.ImportRow(row)
                    ids.Remove(row)
                Else
                    ' With keepChanges, an untouched local row is overwritten outright through
                    ' updateTable; any other existing row goes through insertTable.
                    If keepChanges AndAlso existingIDRow.RowState = DataRowState.Unchanged Then
                        updateTable.ImportRow(row)
                    Else
                        insertTable.ImportRow(row)
                    End If
                End If
            Next

            SyncLock Common.ds.Tables(tableName)
                If updateTable.Rows.Count > 0 Then
                    ' preserveChanges False replaces the current values of unchanged rows with the
                    ' server values.
                    Common.ds.Tables(tableName).Merge(updateTable, False, MissingSchemaAction.Ignore)
                End If

                If insertTable.Rows.Count > 0 Then
                    ' With keepChanges True, Merge keeps the local current values of edited rows
                    ' and takes only the original values from the server. With False, the server
                    ' values replace them.
                    Common.ds.Tables(tableName).Merge(insertTable, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Refreshes the master holidays from the server first, then wraps each non-deleted master
        ''' row in a MasterHoliday.
        ''' </summary>
        Public Shared Function GetMasterHolidays() As ObjectModel.ObservableCollection(Of MasterHoliday)
            Populate(Nothing)

            Dim rows = From r As DataRow In Common.ds.Tables(tableName) _
                       Where r.RowState <> DataRowState.Deleted AndAlso r.Field(Of Boolean)("IsMaster") _
                       Select New MasterHoliday(r)

            Return New ObjectModel.ObservableCollection(Of MasterHoliday)(rows)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName, True)
        End Sub

        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName, "Deleted", False)
        End Function

        ''' <summary>
        ''' The principal ID lives on the shared adapter, not on the row. If another Delete runs
        ''' before Save, the later principal is the one sent with every pending delete.
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)
            ' Throws InvalidCastException if the current principal is not a ValvivioPrincipal, and
            ' NullReferenceException if there is none.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            Common.DeleteRow(row)
        End Sub

        Public Shared Function Find(ByVal ID As Guid) As DataRow
            Return Common.ds.Tables(tableName).Rows.Find(ID)
        End Function

        ''' <summary>
        ''' Both Save overloads pass the shared adapter, so deletes use whatever principal the last
        ''' Delete call stored.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Highest RowVersion among the cached master holidays, worked out by Common from the
        ''' IsMaster filter.
        ''' </summary>
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName, "IsMaster", True)
        End Function

        ''' <summary>
        ''' Uses the same join as Populate's site branch, including the original Holiday_ID
        ''' fallback, so both agree on which rows belong to a site.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
            Return Common.GetMaxRowVersion((From row In Common.ds.Tables("Holiday").AsEnumerable _
               Where row.RowState <> DataRowState.Deleted _
               Join jRow In Common.ds.Tables("SiteHolidays").AsEnumerable _
               On row("ID") Equals If(jRow.HasVersion(DataRowVersion.Original), jRow("Holiday_ID", DataRowVersion.Original), jRow("Holiday_ID")) _
               Where Not jRow.RowState = DataRowState.Deleted AndAlso _
               Equals(jRow("Site_ID"), siteID) _
               Select row))
        End Function

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

    End Class

End Namespace
