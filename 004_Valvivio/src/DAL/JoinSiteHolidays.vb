Imports System.Data.Common

Namespace DAL
''' <summary>
''' Shared data access for links between sites and holidays in the SiteHolidays table. All state is
''' shared, so every caller works with the same adapter and the same rows in Common.ds.
''' </summary>
Friend Class JoinSiteHolidays

    ''' <summary>
    ''' These events are Shared, so handlers stay attached until removed with RemoveHandler.
    ''' Populate raises them synchronously on the caller's thread.
    ''' </summary>
    Public Shared Event HolidayDeleted As HolidayDeletedEventHandler
    Public Shared Event HolidayAdded As HolidayAddedEventHandler
    Public Delegate Sub HolidayAddedEventHandler(ByVal itemRow As DataRow, ByVal joinRow As DataRow, ByVal siteID As Guid)
    Public Delegate Sub HolidayDeletedEventHandler(ByVal id As Guid)
    Public Shared Event ModifiedSiteHolidayRemoved As ModifiedSiteHolidayRemovedEventHandler
    Public Delegate Sub ModifiedSiteHolidayRemovedEventHandler(ByVal itemRow As DataRow, ByVal siteID As Guid)


    Protected Shared tableName As String = "SiteHolidays"
    ''' <summary>
    ''' Only the column count of this table is read, as a sign that the schema loaded. Rows are
    ''' always read through Common.ds.Tables(tableName).
    ''' </summary>
    Private Shared table As DataTable
    Protected Shared theAdapter As DbDataAdapter
    Protected Shared siteIDColumn As String = "Site_ID"
    Protected Shared holidayIDColumn As String = "Holiday_ID"
    Protected Shared holidayTypeColumn As String = "HolidayType"

    ''' <summary>
    ''' Runs once, before the first use of any shared member of the class.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateSiteHolidaysDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateSiteHolidaysDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()

        Dim selectCommand As DbCommand
        Dim insertCommand As DbCommand
        Dim updateCommand As DbCommand
        Dim deleteCommand As DbCommand


        selectCommand = Common.GetNewCommand(90)
        insertCommand = Common.GetNewCommand(90)
        updateCommand = Common.GetNewCommand(90)
        deleteCommand = Common.GetNewCommand(90)

        selectCommand.CommandText = "SELECT * FROM SiteHolidays WHERE Site_ID = @Site_ID"
        ' Only the select command gets a connection in this method; the insert, update and delete
        ' commands get none.
        selectCommand.Connection = Common.GetNewConnection()
        selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSiteHolidays"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Holiday_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Holiday_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@HolidayType", Valvivio.Enums.DbDataType.Int, 4, "HolidayType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@IncludeInEPlex", Valvivio.Enums.DbDataType.Bit, 1, "IncludeInEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSiteHolidays"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Holiday_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Holiday_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@HolidayType", Valvivio.Enums.DbDataType.Int, 4, "HolidayType", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Original key values let the procedure find the stored row even if Site_ID or Holiday_ID
        ' were changed locally.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Holiday_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Holiday_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        updateCommand.Parameters.Add(Common.CreateParameter("@IncludeInEPlex", Valvivio.Enums.DbDataType.Bit, 1, "IncludeInEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Valvivio.Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Valvivio.Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The original RowVersion is sent so the update only matches the row as it was loaded. A
        ' row changed elsewhere since then is not overwritten.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Deletion also requires the loaded RowVersion, so a row changed by another client since
        ' it was loaded is left in place.
        deleteCommand.CommandText = "DELETE FROM SiteHolidays WHERE Site_ID = @Original_Site_ID AND Holiday_ID = @Original_Holiday_ID  AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Holiday_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Holiday_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Valvivio.Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter

    End Function

    Public Shared Sub Populate(ByVal site As Valvivio.Site, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Once any connection attempt in this class fails, Populate does nothing and the local
        ' rows stay as they are.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If

        ' First, make sure the adapter's DataTable schema has been set.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' Next, make sure that all of the required data has been loaded into the
        ' application.
        DAL.Holiday.Populate(Nothing, keepChanges, modifiedIDs)
        ' Holiday rows are loaded before the links so that Holiday.Find in the merge loop can
        ' resolve newly linked holidays.
        DAL.Holiday.Populate(site, keepChanges, modifiedIDs)

        ' Create a temporary DataTable to hold the selected rows.
        Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone()

        ' Now fill the table with current values from the database. We use a shared
        ' data adapter over the entire application, so we must protect it in a 
        ' SyncLock block.
        SyncLock theAdapter.SelectCommand
            ' The parameter is set and Fill runs inside the lock because every caller of Populate
            ' shares the adapter and its single connection.
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = site.ID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                ' Exit Sub inside SyncLock still releases the lock. CanConnect False makes later
                ' calls to Populate return at once.
                Exit Sub
            End Try
            ' Fill leaves an already open connection open, so the Close below is required.
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Now that the tempTable is filled, we can query it using LINQ.
        Dim tempLinq As IEnumerable(Of DataRow) = From joinTableRow As DataRow In Common.ds.Tables(tableName).Rows _
                                                  Where Not (joinTableRow.RowState = DataRowState.Deleted) AndAlso _
                                                      (Equals(joinTableRow("Site_ID"), site.ID)) _
                                                  Select joinTableRow

        ' If we're keeping changes, then we also need to track the IDs of rows that
        ' have been modified.
        If keepChanges Then
            If modifiedIDs Is Nothing Then
                modifiedIDs = New List(Of Guid)
            End If
            ' When the caller passes a list, IDs added here are visible to it afterwards. A list
            ' created above is not, since the parameter is ByVal. Contains keeps IDs from being
            ' added twice.
            modifiedIDs.AddRange(From r As DataRow In tempLinq _
                                 Where r.RowState = DataRowState.Modified And Not modifiedIDs.Contains(CType(r("Holiday_ID"), Guid)) _
                                 Select CType(r("Holiday_ID"), Guid))
        End If

        ' Now we add any new values and update any changed values.
        ' We don't have to worry about deleted rows because they'll still be
        ' in the temp table.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' We also need to save a list of additions if we're modifying changes
            Dim query As IEnumerable(Of DataRow) = From r As DataRow In tempLinq _
                                                   Where modifiedIDs.Contains(CType(r("Holiday_ID"), Guid))

            ' Only locally modified rows whose key is no longer on the server raise an event here.
            For Each row As DataRow In query.ToArray()
                ' First, check to see if the modified value still exists in the database.
                If tempTable.Rows.Find(New Object() {row("Site_ID"), row("Holiday_ID")}) Is Nothing Then
                    ' The user has modified a value that has already been deleted.
                    ' This modified value is invalid.

                    ' First, copy the modified value.
                    Dim newRow As DataRow = Common.ds.Tables(tableName).NewRow()
                    For Each column In Common.ds.Tables(tableName).Columns
                        newRow(column) = row.Item(column)
                    Next

                    ' Now, raise an event to alert the users of which services are
                    ' affected by this change.
                    RaiseEvent ModifiedSiteHolidayRemoved(newRow, site.ID)

                    ' The changed row remains in the local database...
                End If
            Next
        End If

        ' Get all of the rows that have been deleted from the site, and inform
        ' anyone who is interested. Then, delete them from the application.
        For Each row As DataRow In tempLinq.ToArray()
            If tempTable.Rows.Find(New Object() {row(siteIDColumn), row(holidayIDColumn)}) Is Nothing AndAlso _
                Not (keepChanges AndAlso (row.RowState = DataRowState.Modified OrElse row.RowState = DataRowState.Added)) Then
                ' The row has been deleted from the database...
                ' Inform anyone who is interested.
                RaiseEvent HolidayDeleted(row("Holiday_ID"))

                ' Now, delete it from the local project.
                SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' Get the "highest" (and therefore most recent) RowVersion number of the local
        ' rows, so that we skip any rows that we already have.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(tempLinq)


        ' Get all of the rows from the temp table that are newer than the local ones.
        ' We need to account for two cases: either some rows have been modified, in which case
        ' we'll merge them using a temp table, or no rows have been modified, in which case
        ' we can skip the temp stuff and merge directly.
        Dim changedRows As New List(Of DataRow)((From r In tempTable _
                                                 Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

        ' Create new temp tables to hold all the rows we're adding.
        Dim newRows As DataTable = Common.ds.Tables(tableName).Clone()
        Dim modifiedOnServer As DataTable = Common.ds.Tables(tableName).Clone()

        Dim existingRow As DataRow
        ' Looping over a copy lets rows be removed from changedRows inside the loop.
        For Each serverRow As DataRow In changedRows.ToArray()
            ' Scenarios:
            '   - The row does not exist in the local table -> merge it directly
            '   - The row has changed and does not exist in our list of local-modified rows
            '       -> merge it to the "modifiedOnServer" table and mark its corresponding
            '          local row with a conflict error
            '   - The row has not changed on the client and the server has a newer version
            '       -> merge with overwrite changes = TRUE directly
            '   - All other cases - a row doesn't exist on the client, but it does on the
            '     server. This can occur if a row is created on another client and the
            '     CommID has not run yet.
            '       -> import directly

            ' Note - table refers to ds.Tables(tableName) (the local table),
            ' and tempTable refers to a recently-downloaded temp table.

            ' Case 1 or 2: Try to find the same row in the local table. It'll either be
            ' unchanged and therefore mergeable, or changed and deserving to be placed
            ' in the ModifiedOnServer temp table.
            Dim holidayID As Object = serverRow("Holiday_ID")
            Dim siteID As Object = serverRow("Site_ID")
            ' Matches on both key columns against the local rows that survived the removal loop.
            existingRow = tempLinq.FirstOrDefault(Function(x) Equals(x("Holiday_ID"), holidayID) AndAlso _
                                                              Equals(x("Site_ID"), siteID))

            If existingRow Is Nothing Then
                ' Case 1:
                ' The row does not exist in the local table -> merge it directly
                Dim holidayRow As DataRow = Holiday.Find(CType(holidayID, Guid))

                ' HolidayAdded is raised only when the holiday itself is present locally. It fires
                ' before the link row is merged, so handlers receive the server row from the
                ' temporary table.
                If holidayRow IsNot Nothing Then
                    RaiseEvent HolidayAdded(holidayRow, serverRow, site.ID)
                End If

                newRows.ImportRow(serverRow)

                ' We have to remove this row from the list so that step 4
                ' (which will import all rows we didn't skip) doesn't re-add it.
                changedRows.Remove(serverRow)
            ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                ' Case 3:
                ' The row has not changed on the client and the server has a newer version
                '   -> merge with overwrite changes = TRUE directly
                modifiedOnServer.ImportRow(serverRow)
            Else
                ' Case 4:
                ' We've already marked this row for adding below.
                newRows.ImportRow(serverRow)
            End If
        Next

        ' This only excludes other code that locks the same DataTable object.
        SyncLock Common.ds.Tables(tableName)
            ' Step 3: Merge the changed rows back into the table.
            If modifiedOnServer.Rows.Count > 0 Then
                ' preserveChanges is False here, so server values overwrite the local row. Only
                ' rows that were Unchanged locally reach this table.
                Common.ds.Tables(tableName).Merge(modifiedOnServer, False, MissingSchemaAction.Ignore)
            End If
            ' Step 4: Copy any "unchanged" rows and import them directly.
            If newRows.Rows.Count > 0 Then
                ' With keepChanges True, a locally edited row keeps its current values and takes
                ' the server's values only as its original version. With False, the server's
                ' values replace the local ones.
                Common.ds.Tables(tableName).Merge(newRows, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
    End Function

    Public Shared Function GetSiteHolidays(ByVal site As Valvivio.Site) As IEnumerable(Of SiteHoliday)
        Populate(site)
        ' next, make sure that we have some records to work with.
        If table.Columns.Count = 0 OrElse Common.ds.Tables("Holiday").Columns.Count = 0 Then
            Return Enumerable.Empty(Of SiteHoliday)()
        End If


        Dim e = From joinTableRow In Common.ds.Tables(tableName).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
                Join otherTableRow In Common.ds.Tables("Holiday").Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
                On joinTableRow("Holiday_ID") Equals otherTableRow("ID") _
                Where Not (joinTableRow.RowState = DataRowState.Deleted OrElse otherTableRow.RowState = DataRowState.Deleted) _
                    AndAlso Equals(joinTableRow("Site_ID"), site.ID) _
                Select joinTableRow, otherTableRow

        Dim l As New ObjectModel.ObservableCollection(Of SiteHoliday)
        Dim holiday As Valvivio.Holiday
        For Each tuple In e
            holiday = Nothing

            ' Master holidays come from ApplicationSettings.MasterHolidays, which is refreshed
            ' once if the ID is missing. A link whose master holiday is still not found is left
            ' out of the result.
            If CBool(tuple.otherTableRow("IsMaster")) Then
                ' This is a master holiday. We need to get it from the master holiday list.
                Dim id As Guid = tuple.otherTableRow("ID")
                holiday = (From h As MasterHoliday In ApplicationSettings.MasterHolidays
                           Where Equals(h.ID, id)).FirstOrDefault()
                If holiday Is Nothing Then
                    ApplicationSettings.MasterHolidays.Refresh(True)
                    holiday = (From h As MasterHoliday In ApplicationSettings.MasterHolidays
                               Where Equals(h.ID, id)).FirstOrDefault()
                End If

            Else
                ' This is a local holiday. We create it from its row.
                holiday = New Valvivio.Holiday(tuple.otherTableRow)
            End If

            If holiday IsNot Nothing Then

                l.Add(New SiteHoliday(tuple.joinTableRow, site, holiday))

            End If

        Next

        Return l
    End Function


    Public Shared Sub Add(ByVal row As DataRow)
        Common.AddRow(row, tableName)
    End Sub

    Public Shared Function Create(ByVal siteID As Guid, ByVal holidayID As Guid) As DataRow
        Return Common.CreateRow(tableName, "Site_ID", siteID, "Holiday_ID", holidayID)
    End Function

    ''' <summary>
    ''' The row is created detached; it reaches the table only when passed to Add.
    ''' </summary>
    Public Shared Function Create(ByVal siteID As Guid, ByVal holidayID As Guid, ByVal holidayType As Integer) As DataRow
        Dim newRow As DataRow
        newRow = Common.ds.Tables(tableName).NewRow()
        newRow(siteIDColumn) = siteID
        newRow(holidayIDColumn) = holidayID
        newRow(holidayTypeColumn) = holidayType
        Return newRow
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Function Find(ByVal siteID As Guid, ByVal holidayID As Guid) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {siteID, holidayID})
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' HolidayType is written to the row before saving, so the new value stays on the row even if
    ''' the save fails.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal holidayType As Integer, ByVal transaction As DbTransaction)
        row(holidayTypeColumn) = holidayType
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Checks the database, not the local rows, for a link to this holiday at any site. A
    ''' connection failure returns False, the same as no link.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
        Using cn As DbConnection = Common.GetNewConnection()
            Using cm As DbCommand = Common.GetNewCommand(90)
                cm.CommandText = "SELECT Holiday_ID FROM SiteHolidays WHERE Holiday_ID = @ID"
                cm.Connection = cn

                cm.Parameters.Add(Common.CreateParameterWithValue("@ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, ID))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return False
                End Try

                Using reader As DbDataReader = cm.ExecuteReader()
                    If reader.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns True and sets existingHolidayID to the first conflicting holiday at this site, never
    ''' hID itself. existingHolidayID is left unchanged when nothing matches.
    ''' </summary>
    Public Shared Function SiteContainsDate(ByVal sID As Guid, ByVal hID As Guid, ByVal d As Date, ByRef existingHolidayID As Guid, ByVal recurrenceMode As Valvivio.Enums.HolidayRecurrenceMode) As Boolean
        If table.Columns.Count = 0 OrElse Common.ds.Tables("Holiday").Columns.Count = 0 Then
            Return False
        End If

        ' There are going to be two kinds of conflicts:
        ' 1) On the same day in the same year, i.e. two Christmases.
        ' 2) On the same day in any year... i.e. a CNY.
        Dim e As IEnumerable(Of DataRow) = _
            From joinTableRow In Common.ds.Tables(tableName).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
            Join otherTableRow In Common.ds.Tables("Holiday").Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
            On joinTableRow("Holiday_ID") Equals otherTableRow("ID") _
            Where Not (joinTableRow.RowState = DataRowState.Deleted) _
                AndAlso Equals(joinTableRow("Site_ID"), sID) _
            Select otherTableRow

        ' Locally, HolidayDate must equal d exactly, whatever recurrenceMode is. The database
        ' query below compares month and day, and the year only for Once.
        Dim f = From date1 In e _
                Where Not (date1.RowState = DataRowState.Deleted) _
                     AndAlso Not IsDBNull(date1("HolidayDate")) AndAlso date1("HolidayDate") = d AndAlso date1("ID") <> hID

        ' Let's check the database if we do not have any records, just in case the collection is not updated
        If f.Count = 0 Then
            ' The database is queried only when no local row matched, and there holidays flagged
            ' Deleted are ignored.
            Using cn As DbConnection = Common.GetNewConnection()
                Using cm As DbCommand = cn.CreateCommand()
                    cm.CommandText = "SELECT Holiday.ID AS ID FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID " & _
                    "WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 AND Holiday.ID <> @HID AND DATEPART(mm, Holiday.HolidayDate) = @MM And DATEPART(dd, Holiday.HolidayDate) = @DD "
                    cm.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, sID))
                    cm.Parameters.Add(Common.CreateParameterWithValue("@MM", Valvivio.Enums.DbDataType.Int, 4, d.Month))
                    cm.Parameters.Add(Common.CreateParameterWithValue("@DD", Valvivio.Enums.DbDataType.Int, 4, d.Day))
                    cm.Parameters.Add(Common.CreateParameterWithValue("@HID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, hID))

                    ' The base text ends in a space, so appending the year clause keeps the SQL
                    ' valid.
                    If recurrenceMode = Valvivio.Enums.HolidayRecurrenceMode.Once Then
                        ' Established that we are also checking the year
                        cm.CommandText &= "AND DATEPART(YYYY, Holiday.HolidayDate) = @YYYY"
                        cm.Parameters.Add(Common.CreateParameterWithValue("@YYYY", Valvivio.Enums.DbDataType.Int, 4, d.Year))
                    End If

                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        ' A connection failure gives False, which callers cannot tell apart from
                        ' no conflict.
                        Return False
                    End Try

                    Using reader As DbDataReader = cm.ExecuteReader()
                        If reader.HasRows Then
                            SiteContainsDate = True
                            reader.Read()
                            existingHolidayID = reader("ID")
                            reader.Close()
                        Else
                            SiteContainsDate = False
                        End If
                    End Using

                End Using
            End Using

            Exit Function
        End If

        SiteContainsDate = True
        ' f(0) re-runs the query and takes its first match.
        existingHolidayID = f(0)("ID")

    End Function

    ''' <summary>
    ''' Local rows match on month, week and day only; the database query also requires
    ''' RecurrenceMode = 2 and Deleted = 0.
    ''' </summary>
    Public Shared Function SiteContainsPattern(ByVal sID As Guid, ByVal hID As Guid, ByVal week As Integer, ByVal day As Integer, ByVal month As Integer, ByRef existingHolidayID As Guid) As Boolean
        If table.Columns.Count = 0 OrElse Common.ds.Tables("Holiday").Columns.Count = 0 Then
            Return False
        End If

        Dim e As IEnumerable(Of DataRow) = _
            From joinTableRow In Common.ds.Tables(tableName).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
            Join otherTableRow In Common.ds.Tables("Holiday").Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted) _
            On joinTableRow("Holiday_ID") Equals otherTableRow("ID") _
            Where Equals(joinTableRow("Site_ID"), sID) _
            Select otherTableRow


        Dim f = From date1 In e _
                Where Not IsDBNull(date1("RecurrenceMonth")) AndAlso date1("RecurrenceMonth") = month AndAlso _
                    Not IsDBNull(date1("RecurrenceDay")) AndAlso date1("RecurrenceDay") = day AndAlso _
                    Not IsDBNull(date1("RecurrenceWeek")) AndAlso date1("RecurrenceWeek") = week AndAlso _
                    date1("ID") <> hID

        ' Let's check the database if we do not have any records
        If f.Count = 0 Then
            Using cn As DbConnection = Common.GetNewConnection()
                Using cm As DbCommand = cn.CreateCommand()

                    With cm
                        .CommandText = "SELECT Holiday.ID AS ID FROM Holiday INNER JOIN SiteHolidays ON Holiday.ID = SiteHolidays.Holiday_ID " & _
                            "WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 And Holiday.RecurrenceMode=2 And " & _
                            "Holiday.RecurrenceMonth=@Month And Holiday.RecurrenceWeek=@Week And Holiday.RecurrenceDay=@Day And Holiday.ID <> @HID"
                        .Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, sID))
                        .Parameters.Add(Common.CreateParameterWithValue("@Week", Valvivio.Enums.DbDataType.Int, 4, week))
                        .Parameters.Add(Common.CreateParameterWithValue("@Day", Valvivio.Enums.DbDataType.Int, 4, day))
                        .Parameters.Add(Common.CreateParameterWithValue("@Month", Valvivio.Enums.DbDataType.Int, 4, month))
                        .Parameters.Add(Common.CreateParameterWithValue("@HID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, hID))

                        Try
                            cn.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Return False
                        End Try

                        Using reader As DbDataReader = .ExecuteReader()
                            If reader.HasRows Then
                                SiteContainsPattern = True
                                reader.Read()
                                existingHolidayID = reader("ID")
                                reader.Close()
                            Else
                                SiteContainsPattern = False
                            End If
                        End Using

                    End With
                End Using
            End Using

            Exit Function
        End If

        SiteContainsPattern = True
        existingHolidayID = f(0)("ID")

    End Function

    ''' <summary>
    ''' Counts only links already saved in the database with IncludeInEPlex = 1, so unsaved local
    ''' changes are not counted. Returns 0 if the connection fails.
    ''' </summary>
    Public Shared Function NumberOfEPlexHolidays(ByVal site As Valvivio.Site) As Integer
        Dim c As Integer = 0

        Using cn As DbConnection = Common.GetNewConnection()
            Using cm As DbCommand = Common.GetNewCommand(90)
                cm.CommandText = "SELECT COUNT(Holiday_ID) AS HolidayCount FROM SiteHolidays WHERE Site_ID = @Site_ID AND IncludeInEPlex = 1"
                cm.Connection = cn

                cm.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, site.ID))

                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return 0
                End Try

                Using reader As DbDataReader = cm.ExecuteReader()
                    ' COUNT returns one row even with no matches, giving 0.
                    If reader.HasRows Then
                        reader.Read()
                        If Not IsDBNull(reader("HolidayCount")) Then
                            c = reader("HolidayCount")
                        End If
                    End If
                End Using

            End Using
        End Using

        Return c

    End Function

End Class
End Namespace
