Namespace DAL
    ''' <summary>
    ''' All state is shared: one table holds the links for every Present3.
    ''' </summary>
    Friend Class JoinPresent3TimeZones

        Protected Shared tableName As String = "Present3TimeZones" 'The name of the table 
        Private Shared table As DataTable                          'ADO.NET DataTable to hold Present3TimeZones
        Protected Shared present3IDColumnName As String = "Present3_ID"   'These tell 
        Protected Shared timeZoneIDColumnName As String = "TimeZone_ID"   '   the DB columns names
        Protected Shared theAdapter As Data.Common.DbDataAdapter = CreatePresent3TimeZonesDataAdapter()
        Friend Shared Event P3TimeZoneAssignmentRemoved(ByVal p3ID As Guid, ByVal timezoneID As Guid)
        Friend Shared Event P3TimeZoneAssignmentAdded(ByVal p3ID As Guid, ByVal timezoneID As Guid)

#Region "Constructors"

        ''' <summary>
        ''' Initialises the shared table
        ''' </summary>
        Shared Sub New()
            ' Initialise the Present3TimeZones table
            table = CreateTableAndFillSchema(tableName)
        End Sub

#End Region


#Region "DataAdapter Creator/Stored procedures"

        ''' <summary>
        ''' Creates a new SQLAdapter for the table.
        ''' </summary>
        Private Shared Function CreatePresent3TimeZonesDataAdapter() As Data.Common.DbDataAdapter
            Dim theAdapter As Data.Common.DbDataAdapter = GetNewDataAdapter()
            Dim query As Data.Common.DbCommand = GetNewCommand(90)
            Dim insert As Data.Common.DbCommand = GetNewCommand(90)
            Dim update As Data.Common.DbCommand = GetNewCommand(90)
            Dim delete As Data.Common.DbCommand = GetNewCommand(90)

            ' Query will get all records that match the ID
            query.CommandText = "SELECT * FROM Present3TimeZones WHERE Present3_ID = @Present3_ID"
            ' Only the select command gets its own connection here; Populate opens and closes it
            ' around each fill.
            query.Connection = GetNewConnection()
            query.Parameters.Add(CreateParameter("@Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID"))
            theAdapter.SelectCommand = query

            ' Insert will insert a new record into the Present3TimeZones table 
            insert.CommandText = "InsertPresent3TimeZones"
            insert.CommandType = CommandType.StoredProcedure
            insert.Parameters.Add(CreateParameter("@Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID"))
            insert.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID"))
            theAdapter.InsertCommand = insert

            ' Update will update the record
            update.CommandText = "UpdatePresent3TimeZones"
            update.CommandType = CommandType.StoredProcedure
            update.Parameters.Add(CreateParameter("@Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID"))
            update.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID"))
            ' The Original parameters locate the stored row even when an edit changed either key
            ' column.
            update.Parameters.Add(CreateParameter("@Original_Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original))
            update.Parameters.Add(CreateParameter("@Original_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original))
            theAdapter.UpdateCommand = update


            ' Delete will delete the record
            delete.CommandText = "DELETE FROM Present3TimeZones WHERE Present3_ID = @Original_Present3_ID AND TimeZone_ID = @Original_TimeZone_ID"
            ' Deleted rows have no Current version, so the key values are read from Original.
            delete.Parameters.Add(CreateParameter("@Original_Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original))
            delete.Parameters.Add(CreateParameter("@Original_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original))
            theAdapter.DeleteCommand = delete

            Return theAdapter
        End Function

#End Region


#Region "Get"

        ''' <summary>
        ''' Returns an IEnumerable list of Valvivio.TimeZone 
        ''' </summary>
        Public Shared Function GetPresent3TimeZones(ByVal present3 As Global.Valvivio.Present3) As IEnumerable(Of Valvivio.TimeZone)
            Populate(present3.ID)
            ' No columns means Populate could not connect or could not load the schema.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Valvivio.TimeZone)
            End If

            ' The shared table holds links for every Present3, hence the Where. Links whose time
            ' zone is not in ApplicationSettings.TimeZones are dropped. The query runs only when
            ' enumerated, so it sees the table as it is at that time.
            Dim tzs = From dr As DataRow In ds.Tables(tableName) _
                    Where dr.RowState <> DataRowState.Deleted _
                    Join tz As Valvivio.TimeZone In ApplicationSettings.TimeZones On dr("TimeZone_ID") Equals tz.ID _
                    Where CType(dr("Present3_ID"), Guid) = present3.ID _
                    Select tz
            Return tzs
        End Function

#End Region


#Region "Create/Add/Delete"

        ''' <summary>
        ''' Creates a new Present3TimeZones DataRow and adds it to the table.
        ''' </summary>
        Public Shared Function Create(ByVal p3ID As Guid, ByVal tzID As Guid) As DataRow
            ' An existing pair is returned as it is, so adding a duplicate never breaks the
            ' two-column primary key.
            Dim row As DataRow = Find(p3ID, tzID)

            If row Is Nothing Then
                row = ds.Tables(tableName).NewRow
                row.Item(present3IDColumnName) = p3ID
                row.Item(timeZoneIDColumnName) = tzID

                table.Rows.Add(row)
            End If

            Return row
        End Function

        Public Shared Function Find(ByVal p3ID As Guid, ByVal tzID As Guid) As DataRow
            ' Key values must follow the primary key's column order: Present3_ID, then
            ' TimeZone_ID. Returns Nothing when the pair is absent.
            Return ds.Tables(tableName).Rows.Find(New Object() {p3ID, tzID})
        End Function

        ''' <summary>
        ''' Mark the row as deleted
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub


        ''' <summary>
        ''' Save will update the underlying data with respect to any additions, deletions, or modifications.
        ''' </summary>
        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As Data.Common.DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Adds a new Present3TimeZones DataRow to the datatable
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Add a Present3's TimeZones to the table from the database and
        ''' merges with existing case.
        ''' </summary>
        Public Shared Sub Populate(ByVal p3ID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

            ' When offline, the local rows are left exactly as they are.
            If Not DatabaseState.CanConnect Then Exit Sub


            'Make sure the table is Created & Filled with Schema
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                'Warning: Failed to Create/Fill/Acquire the Schema.
                '-The program can not continue.
                Exit Sub
            End If

            'Get the Present3.TimeZones for this case
            Dim _table As DataTable = ds.Tables(tableName).Clone()

            'Populate the table replacing all the values... 
            SyncLock theAdapter.SelectCommand
                ' set the present3ID parameter of the adapter
                theAdapter.SelectCommand.Parameters("@Present3_ID").Value = p3ID

                ' fill the table with data
                Try
                    ' The SyncLock around this keeps concurrent callers from overwriting the
                    ' shared @Present3_ID parameter between setting it and filling.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' Log error
                    ErrorManagement.LogError(ex.ToString)
                    ' A failed open marks the database unreachable, so later calls exit at the
                    ' CanConnect check. Nothing is merged and no events fire.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                ' Filling a schema clone keeps the fetched rows apart from the local ones until
                ' the comparison below. The clone also carries the primary key that
                ' _table.Rows.Find needs.
                Try
                    theAdapter.Fill(_table)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Get a list of modified DataRows, those we will need to keep,
            Dim rowsToKeep As List(Of Data.DataRow) = _
                New List(Of Data.DataRow)(ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", p3ID), Nothing, DataViewRowState.OriginalRows))
            rowsToKeep.AddRange(ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", p3ID), Nothing, DataViewRowState.Deleted))
            'If DataRows have been modified, 
            '    Check to see if there is a matching DataRow in the DB table:  
            '    If NOT then, the row should be deleted 
            '    If so, update Modified DataRow with any new information from the DB
            For Each row As DataRow In rowsToKeep
                ' A row already removed earlier in this loop is Detached and has no version left
                ' to read.
                If row.RowState = DataRowState.Detached Then Continue For

                ' Deleted rows have only an Original version, and a Modified row must be matched
                ' by the key it still has in the database.
                Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

                Dim other As DataRow = _table.Rows.Find(New Object() {row.Item(present3IDColumnName, version), _
                                                                      row.Item(timeZoneIDColumnName, version)})
                If other Is Nothing And row.RowState <> DataRowState.Added Then
                    ' Only an Unchanged row may be SetAdded. Marking it Added makes the next save
                    ' insert the link again instead of dropping a link the database no longer
                    ' holds.
                    If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
                        Dim originalRow As DataRow = ds.Tables(tableName).Rows.Find(New Object() {row.Item(present3IDColumnName, version),
                                                                                                  row.Item(timeZoneIDColumnName, version)})
                        'we set the row to Added 
                        'so that it will go through and reconfirm the present3_timezone assignment
                        If originalRow IsNot Nothing Then originalRow.SetAdded()
                    Else
                        RaiseEvent P3TimeZoneAssignmentRemoved(p3ID, row(timeZoneIDColumnName, version))
                        ' Removing discards the row and any pending change outright, so no delete
                        ' is sent for it on the next save.
                        SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                End If
            Next

            'look through each row in _table
            'if an assignment is not in rowsToKeep, then raise a P3TimeZoneAssignmentAdded Event
            Dim presenceGroupsToAdd As New List(Of Guid)
            For Each datarec In _table.Rows
                Dim tzID = datarec("TimeZone_ID")
                Dim rowInDB = rowsToKeep.FirstOrDefault(Function(x)
                                                            Dim ver = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                            Return Not x.RowState = DataRowState.Detached AndAlso _
                                                                        (Equals(x("Present3_ID", ver),
                                                                                p3ID) And _
                                                                        Equals(x("TimeZone_ID", ver),
                                                                                tzID))
                                                        End Function)
                ' A fetched pair with no loaded row locally is reported as added, even if the same
                ' pair is pending locally as an Added row.
                If rowInDB Is Nothing Then presenceGroupsToAdd.Add(tzID)
            Next

            'merge newly filled table with existing case
            SyncLock ds.Tables(tableName)
                ' With preserveChanges False, pending local edits on a pair the database still
                ' holds are overwritten by the fetched row. Local Added rows with no fetched match
                ' stay as they are.
                ds.Tables(tableName).Merge(_table, False, MissingSchemaAction.Ignore)
            End SyncLock

            'fire an event for each
            For Each pgID In presenceGroupsToAdd
                ' Raised after the merge so that handlers read the updated table.
                RaiseEvent P3TimeZoneAssignmentAdded(p3ID, pgID)
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Runs directly in the given transaction and leaves the local table untouched. When
        ''' connected, the transaction must not be Nothing.
        ''' </summary>
        Public Shared Sub ClearP3TimeZonesFromDatabase(ByVal p3id As System.Guid, ByVal transaction As Data.Common.DbTransaction)
            If DatabaseState.CanConnect Then
                Dim cmd As Data.Common.DbCommand = transaction.Connection.CreateCommand
                cmd.CommandText = "Delete From Present3TimeZones WHERE [Present3_ID] = @Present3_ID "
                cmd.Parameters.Add(CreateParameter("@Present3_ID", Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID"))
                cmd.Parameters("@Present3_ID").Value = p3id
                cmd.Transaction = transaction
                cmd.ExecuteNonQuery()
            End If
        End Sub

    End Class

End Namespace
