' Loads, refreshes and saves schedule rows for one time zone through one shared data adapter. That
' adapter runs a select, stored-procedure insert and update, and a delete that checks the row
' version. Populate reads the database rows for a time zone into a scratch clone, then reconciles
' the ds Schedule table: it removes rows gone from the database, imports new ones, and merges rows
' whose RowVersion is newer than the newest local one, optionally keeping unsaved local edits.
' Events report removed, vanished-but-modified and added rows as they are found. GetSchedules runs
' Populate before wrapping the surviving rows, and the AcceptChanges overloads drop locally
' soft-deleted rows once changes are accepted.
Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Every member is Shared, so one adapter, one set of events and one reconciliation path serve
    ''' all callers in the process.
    ''' </summary>
    Friend Class Schedule

#Region " Events "

        ''' <summary>
        ''' Raised from Populate when an ID in modifiedIDs no longer exists in the database but
        ''' still has a local row. The argument is a detached copy made with NewRow, not the row in
        ''' the table.
        ''' </summary>
        Public Shared Event ModifiedScheduleDeleted(id As DataRow)
        ''' <summary>
        ''' When the schedule is deleted this event is raised.  It can be caught by the DAL timezone class
        ''' and update the schedule field in the timezone table.
        ''' </summary>
        ''' <param name="id">The id of the schedule which was deleted.</param>
        Public Shared Event ScheduleDeleted(id As Guid, tzID As Guid)

        ''' <summary>
        ''' Raised after a database row with no local counterpart is imported. The argument is the
        ''' imported row, looked up by primary key in the ds table.
        ''' </summary>
        Public Shared Event ScheduleAdded(row As DataRow)

#End Region 'Events

#Region " Fields "

        ''' <summary>
        ''' Used as the key into ds and for the Common helpers; the SQL text below spells the table
        ''' name separately, so both must change together.
        ''' </summary>
        Private Shared ReadOnly tableName As String = "Schedule"

        ''' <summary>
        ''' Built once when the type initializes, before table below. Its commands are reused by
        ''' every Populate and Save call, which is why Populate locks the select command while it
        ''' sets the parameter and uses the connection.
        ''' </summary>
        Private Shared theAdapter As System.Data.Common.DbDataAdapter = CreateScheduleDataAdapter()

        ''' <summary>
        ''' Populate and GetSchedules treat a column count of zero as a schema that has not loaded
        ''' yet.
        ''' </summary>
        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

#End Region 'Fields

        Private Shared Function CreateScheduleDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            'Create Parameters for Command Object
            Dim selectCommand As DbCommand = GetNewCommand(90)
            Dim insertCommand As DbCommand = GetNewCommand(90)
            Dim updateCommand As DbCommand = GetNewCommand(90)
            Dim deleteCommand As DbCommand = GetNewCommand(90)

            'Set Up Select Command
            selectCommand.CommandText = "SELECT * FROM Schedule WHERE TimeZone_ID = @Timezone_ID"
            ' Only the select command is given a connection here; the insert, update and delete
            ' commands have none set in this method.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            'Set Up Insert Command
            insertCommand.CommandText = "InsertSchedule"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' Each parameter binds by name to the column of the same name and reads the row's
            ' Current version, so the stored procedure gets the values as edited.
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@MondayStart", Enums.DbDataType.DateTime, 8, "MondayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@MondayStop", Enums.DbDataType.DateTime, 8, "MondayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TuesdayStart", Enums.DbDataType.DateTime, 8, "TuesdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TuesdayStop", Enums.DbDataType.DateTime, 8, "TuesdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@WednesdayStart", Enums.DbDataType.DateTime, 8, "WednesdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@WednesdayStop", Enums.DbDataType.DateTime, 8, "WednesdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ThursdayStart", Enums.DbDataType.DateTime, 8, "ThursdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ThursdayStop", Enums.DbDataType.DateTime, 8, "ThursdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@FridayStart", Enums.DbDataType.DateTime, 8, "FridayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@FridayStop", Enums.DbDataType.DateTime, 8, "FridayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SaturdayStart", Enums.DbDataType.DateTime, 8, "SaturdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SaturdayStop", Enums.DbDataType.DateTime, 8, "SaturdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SundayStart", Enums.DbDataType.DateTime, 8, "SundayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SundayStop", Enums.DbDataType.DateTime, 8, "SundayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday1Start", Enums.DbDataType.DateTime, 8, "Holiday1Start", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday1Stop", Enums.DbDataType.DateTime, 8, "Holiday1Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday2Start", Enums.DbDataType.DateTime, 8, "Holiday2Start", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday2Stop", Enums.DbDataType.DateTime, 8, "Holiday2Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday3Start", Enums.DbDataType.DateTime, 8, "Holiday3Start", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Holiday3Stop", Enums.DbDataType.DateTime, 8, "Holiday3Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@IsDefaultOffSchedule", Enums.DbDataType.Bit, 1, "IsDefaultOffSchedule", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            'Set Up Update Command
            updateCommand.CommandText = "UpdateSchedule"
            updateCommand.CommandType = CommandType.StoredProcedure
            ' TimeZone_ID is not among the update parameters. The row is identified only by the
            ' Original ID and RowVersion further down.
            updateCommand.Parameters.Add(CreateParameter("@MondayStart", Enums.DbDataType.DateTime, 8, "MondayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@MondayStop", Enums.DbDataType.DateTime, 8, "MondayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TuesdayStart", Enums.DbDataType.DateTime, 8, "TuesdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TuesdayStop", Enums.DbDataType.DateTime, 8, "TuesdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@WednesdayStart", Enums.DbDataType.DateTime, 8, "WednesdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@WednesdayStop", Enums.DbDataType.DateTime, 8, "WednesdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ThursdayStart", Enums.DbDataType.DateTime, 8, "ThursdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ThursdayStop", Enums.DbDataType.DateTime, 8, "ThursdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@FridayStart", Enums.DbDataType.DateTime, 8, "FridayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@FridayStop", Enums.DbDataType.DateTime, 8, "FridayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SaturdayStart", Enums.DbDataType.DateTime, 8, "SaturdayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SaturdayStop", Enums.DbDataType.DateTime, 8, "SaturdayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SundayStart", Enums.DbDataType.DateTime, 8, "SundayStart", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SundayStop", Enums.DbDataType.DateTime, 8, "SundayStop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday1Start", Enums.DbDataType.DateTime, 8, "Holiday1Start", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday1Stop", Enums.DbDataType.DateTime, 8, "Holiday1Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday2Start", Enums.DbDataType.DateTime, 8, "Holiday2Start", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday2Stop", Enums.DbDataType.DateTime, 8, "Holiday2Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday3Start", Enums.DbDataType.DateTime, 8, "Holiday3Start", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Holiday3Stop", Enums.DbDataType.DateTime, 8, "Holiday3Stop", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' RowVersion travels as an eight-byte binary value from the Original version, the
            ' value last read from the database, not any local edit.
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@IsDefaultOffSchedule", Enums.DbDataType.Bit, 1, "IsDefaultOffSchedule", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            'Set Up Delete Command
            deleteCommand.CommandText = "DELETE FROM Schedule WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            ' Matching both ID and RowVersion means that if another session changed the row after
            ' it was read, no row satisfies the WHERE clause and nothing is deleted.
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

        ''' <summary>
        ''' Reconciles the ds table with the database for one time zone. With keepChanges False,
        ''' database values overwrite local ones. With keepChanges True, local edits and unsaved
        ''' added rows survive, and modifiedIDs names rows the caller has edited, which get extra
        ''' handling when they vanish or carry a Deleted flag.
        ''' </summary>
        Public Shared Sub Populate(timeZoneID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
            ' When CanConnect is False, nothing is read or changed, and GetSchedules then returns
            ' whatever ds already holds.
            If DatabaseState.CanConnect Then
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

                'we only want to populate those schedules in the ds for this database - they all have the same TZ ID
                Dim tempTable As DataTable     'we do not want to modify the existing rows in ds if there are still changes in the dataset

                ' Clone copies the schema and primary key but no rows, so the fresh read stays
                ' apart from ds. The Rows.Find calls on tempTable depend on that cloned key.
                tempTable = ds.Tables(tableName).Clone()

                ' The lock covers setting the parameter, opening, filling and closing, because the
                ' adapter and its connection are shared by concurrent callers.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Timezone_ID").Value = timeZoneID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ' On a failed open, the error is logged and CanConnect is cleared so later
                        ' calls skip the database; ds is left untouched.
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(tempTable)
                    Finally
                        ' The connection closes even when Fill throws; the exception still
                        ' propagates to the caller.
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' Lazy query: local rows of this time zone not in the Deleted state. It is
                ' re-evaluated on each enumeration, so later uses see removals and imports made in
                ' between. RowState is tested first because reading a column of a Deleted row
                ' throws, and OrElse skips that read.
                Dim rows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName) Where Not (row.RowState = DataRowState.Deleted OrElse
                                                                                                              Not Equals(row("Timezone_ID"), timeZoneID))

                'Merge any updated rows if they are also in the modifiedIDs list
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    'Get any deleted rows that are in the modifiedIDs list
                    Dim IDsnotInTempTable As New System.Text.StringBuilder
                    ' idsToLoad.Count gives each placeholder its index. If modifiedIDs is A, B, C
                    ' and only A and C are missing, the text becomes "@ID0,@ID1,", the trailing
                    ' comma is trimmed, and the query reads IN (@ID0,@ID1) with @ID0 = A and @ID1
                    ' = C.
                    Dim idsToLoad As New List(Of Guid)

                    'Loop through the rows that are in the modifiedIDs list and add those that are not in the database table to the string builder
                    For Each Id As Guid In modifiedIDs
                        ' A modified ID missing from the time-zone read may still exist in the
                        ' database under another TimeZone_ID. The query below fetches those by ID
                        ' alone.
                        If tempTable.Rows.Find(Id) Is Nothing Then
                            IDsnotInTempTable.Append($"@ID{idsToLoad.Count},")
                            idsToLoad.Add(Id)
                        End If
                    Next

                    If IDsnotInTempTable.Length > 0 Then
                        IDsnotInTempTable.Remove(IDsnotInTempTable.Length - 1, 1)

                        ' A separate connection is used here, not the shared adapter's, so this
                        ' query runs outside the SyncLock. Both Using blocks dispose their objects
                        ' even on the early Exit Sub.
                        Using connection As DbConnection = GetNewConnection
                            ' Bulid the adapter
                            Using adapter As DbDataAdapter = GetNewDataAdapter($"SELECT * FROM Schedule WHERE ID IN ({IDsnotInTempTable.ToString()})", connection, 90)
                                For index As Integer = 0 To idsToLoad.Count - 1
                                    adapter.SelectCommand.Parameters.Add(CreateParameter($"@ID{index}", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                    adapter.SelectCommand.Parameters($"@ID{index}").Value = idsToLoad(index)
                                Next
                                Try
                                    connection.Open()
                                Catch ex As Exception
                                    ErrorManagement.LogError(ex.ToString())
                                    DatabaseState.CanConnect = False
                                    Exit Sub
                                End Try
                                ' Rows found by ID join tempTable, so only IDs absent from the
                                ' database altogether stay unfound in the loop below.
                                adapter.Fill(tempTable)
                            End Using
                        End Using

                    End If

                    'Identify any deleted rows that are in the modifiedIds list, then reinsert those rows in the ds table so they can be saved
                    For Each id As Guid In modifiedIDs
                        ' After the second read, an unfound ID means no database row has it at
                        ' all.
                        Dim found As Boolean = tempTable.Rows.Find(id) IsNot Nothing
                        If Not found Then
                            Dim currentid As Guid = id    'tmp ID
                            ' The local counterpart must be a live row of this time zone; if there
                            ' is none, no event is raised.
                            Dim oldRow As DataRow = (From row As DataRow In rows Where Equals(row("ID"), currentid)).FirstOrDefault()
                            If oldRow IsNot Nothing Then
                                ' Copying every column into a detached NewRow gives listeners a
                                ' snapshot that stays readable even if the loop below removes
                                ' oldRow from the table.
                                Dim deletedRow As DataRow = ds.Tables(tableName).NewRow()
                                For Each column In ds.Tables(tableName).Columns
                                    deletedRow(column) = oldRow(column)
                                Next
                                'This is the information we really need.
                                RaiseEvent ModifiedScheduleDeleted(deletedRow)
                            End If
                        End If
                    Next
                End If

                'All other deleted rows okay
                For Each row As DataRow In rows.ToArray()
                    ' The loop walks a snapshot array because removing from the table while the
                    ' lazy query enumerates it would throw. Every local row of this time zone that
                    ' is missing from the fresh read is removed, except rows added locally and not
                    ' yet saved when keepChanges is True. The event
                    ' is raised while the row is still in the table. Rows.Remove leaves no pending
                    ' delete to send to the database.
                    If Not (keepChanges AndAlso row.RowState = DataRowState.Added) AndAlso tempTable.Rows.Find(row.Item("ID")) Is Nothing Then
                        RaiseEvent ScheduleDeleted(row("ID"), timeZoneID)
                        ' This lock is the same object the merges below lock, so removals and
                        ' merges from concurrent Populate calls do not interleave.
                        SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                'get all rows in the table from the databases that are not in ds or have been updated in the database
                Dim RowVersion = Common.GetMaxRowVersion(rows)

                'if something has changed in the database since last update then refresh that schedule
                Dim rowsToUpdate As New List(Of DataRow)(From row As DataRow In tempTable.AsEnumerable() Where TimestampOperators.Compare(row("RowVersion"), RowVersion) > 0)

                'rowsToUPdate contains those rows in ds which have been updated and not changed OR have not changed but have been updated
                'update all rows except those rows which have been changed by the user but not yet updated
                Dim updatedRows As DataTable = ds.Tables(tableName).Clone()

                'keep those rows which have not changed in the database for now
                Dim holdRows As DataTable = ds.Tables(tableName).Clone()

                ' The loop walks an array copy because rowsToUpdate.Remove runs inside it.
                ' rowsToUpdate holds fresh rows whose version compares greater than the highest
                ' remaining local one. With local maximum 2000 and database versions 1990, 2000
                ' and 2015, only the 2015 row is here.
                For Each row As DataRow In rowsToUpdate.ToArray()
                    Dim rowID = row("ID")
                    ' rows is re-evaluated here, so it excludes rows removed above and includes
                    ' rows imported on earlier passes of this loop.
                    Dim oldRow As DataRow = (From r As DataRow In rows Where Equals(r("ID"), rowID)).FirstOrDefault()
                    ' No local row means the schedule was added in the database by someone else.
                    ' It is imported directly instead of merged.
                    If oldRow Is Nothing Then
                        rowsToUpdate.Remove(row)

                        'if it is a new row in the database, add it to the ds set
                        ds.Tables(tableName).ImportRow(row)
                        ' Find by primary key returns the row just imported into ds, not the
                        ' tempTable row.
                        RaiseEvent ScheduleAdded(ds.Tables(tableName).Rows.Find(row("ID")))

                    Else    'if we want to keep changes and the row selected has not been changed then we 
                        ' With keepChanges, untouched local rows go to holdRows to be overwritten
                        ' outright. Rows with local edits, or every row when keepChanges is False,
                        ' go to updatedRows.
                        If keepChanges AndAlso oldRow.RowState = DataRowState.Unchanged Then
                            'This is important for multiple timezones on a page
                            holdRows.ImportRow(row)
                        Else
                            updatedRows.ImportRow(row)
                        End If
                    End If
                Next

                ' Both merges sit under one lock, so other callers never see holdRows applied
                ' without updatedRows.
                SyncLock ds.Tables(tableName)
                    'Bring in the changes from other sessions
                    If holdRows.Rows.Count > 0 Then
                        ' preserveChanges False is harmless here because every held row is
                        ' Unchanged locally, so no edit is lost.
                        ds.Merge(holdRows, False, MissingSchemaAction.Ignore)
                    End If
                    If updatedRows.Rows.Count > 0 Then
                        ' With keepChanges True, Merge keeps the user's Current values and writes
                        ' the database values, including the newer RowVersion, into the Original
                        ' version. That is the version the update command sends as
                        ' @Original_RowVersion. With False, database values replace local edits.
                        ds.Merge(updatedRows, keepChanges, MissingSchemaAction.Ignore)
                    End If
                End SyncLock

                'clear the Deleted flag on the records that this user has modified
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    ' The Deleted column is a soft-delete flag, unrelated to RowState. Rows in the
                    ' Deleted state are excluded first so reading the column does not throw.
                    Dim deletedrows = From row In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso row("Deleted") = True AndAlso
                               modifiedIDs.Contains(CType(row("ID"), Guid))
                    For Each row In deletedrows
                        ' Changing a field does not alter the Rows collection, so the lazy query
                        ' can keep enumerating. This clears the flag whatever the merges wrote for
                        ' these rows.
                        row("Deleted") = False
                    Next
                End If

            End If
        End Sub

        Public Shared Function GetMaxRowVersion(timezoneID As Guid) As Long
            ' Passes the table name and the time-zone column so Common can compute the highest row
            ' version for this time zone.
            Return Common.GetMaxRowVersion(tableName, "TimeZone_ID", timezoneID)
        End Function

        Public Shared Function GetSchedules(timeZone As Valvivio.TimeZone, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing) As IEnumerable(Of Valvivio.Schedule)
            ' Populate runs first so the result reflects the database when it is reachable;
            ' otherwise the existing ds rows are used.
            Populate(timeZone.ID, keepChanges, modifiedIDs)

            ' An empty result means the schema never loaded, for example when FillSchema failed
            ' inside Populate.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Schedule)()

            ' The query is lazy: each enumeration re-reads the ds table and builds new Schedule
            ' objects, so two passes give different instances. The RowState test precedes the
            ' TimeZone_ID read through AndAlso.
            Return From row As DataRow In ds.Tables(tableName) Where
               Not row.RowState = DataRowState.Deleted AndAlso
               CType(row("TimeZone_ID"), Guid) = timeZone.ID
               Select New Valvivio.Schedule(row, timeZone)

        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub MarkAsDeleted(row As DataRow)
            ' RejectChanges first restores the row's Original values, so for an edited row the
            ' only pending change left is the Deleted flag. The row stays in the table and is
            ' later saved through the update command with @Deleted.
            row.RejectChanges()
            row("Deleted") = True
        End Sub

        Public Shared Sub Save(rowsToSave As DataRow(), transaction As DbTransaction)
            ' The rows go through the shared adapter, so inserts and updates use the stored
            ' procedures and deletes carry the ID and RowVersion check, all within the caller's
            ' transaction.
            Common.Save(rowsToSave, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(row As DataRow)
            AddRow(row, tableName, True)
        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
            ' The state checks come first because reading a column of a Deleted row throws, and
            ' AndAlso stops before the read.
            If row.RowState <> Data.DataRowState.Deleted AndAlso row.RowState <> Data.DataRowState.Detached AndAlso
               row("Deleted") Then
                ' A soft-deleted row leaves the local table once its changes are accepted.
                ' Rows.Remove leaves no pending delete for a later Save.
                row.Table.Rows.Remove(row)
            End If
        End Sub

        Public Shared Sub AcceptChanges(rows As DataRow())
            ' This applies the same rule as the single-row overload, after Common accepts the
            ' whole array.
            Common.AcceptChanges(rows)
            For Each row As DataRow In rows
                ' Each row is checked separately, so rows that became Detached or Deleted during
                ' acceptance are skipped.
                If row.RowState <> Data.DataRowState.Deleted AndAlso row.RowState <> Data.DataRowState.Detached AndAlso
                   row("Deleted") Then
                    row.Table.Rows.Remove(row)
                End If
            Next
        End Sub

    End Class
End Namespace
