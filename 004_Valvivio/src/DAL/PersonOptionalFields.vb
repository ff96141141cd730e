' Keeps a shared, cached table of a person's optional field values that have no site, and
' exchanges those rows with the database through one shared data adapter and some direct SQL.
' Populate fills a schema clone with the person's rows while holding a lock on the shared select
' command. It then reconciles the caller's working table against those rows, raising
' PersonOptionalFieldDeleted or re-adding rows the caller kept changes for, and finally merges.
' Save pushes one row through the adapter and retries a failed insert as an update. The shared
' constructor wires handlers that raise PersonOptionalFieldAdded and drop rows whose optional
' field was deleted. BulkUpdate writes site fields before common fields for each person inside the
' caller's transaction.
Imports System.Data.Common
Imports Valvivio.Enums
Imports EPLEXTools.ListExtensions
Namespace DAL
    Friend Class PersonOptionalFields
        ''' <summary>
        ''' Used both as the schema name for the cached table and as the key into the shared
        ''' dataset's Tables in Create, GetMaxRowVersion, Find and OptionalFieldDeleted.
        ''' </summary>
        Private Shared tableName As String = "PersonOptionalFields"
        Private Shared theAdapter As DbDataAdapter = CreatePersonOptionalFieldsDataAdapter()
        ''' <summary>
        ''' Cached table used by GetOptionalFieldValues and as Populate's default working table;
        ''' Populate fills its schema again if it ends up with no columns.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
        ''' <summary>
        ''' Populate raises this with the original ID column of a row that no longer exists in the
        ''' database and whose changes are not being kept.
        ''' </summary>
        Public Delegate Sub PersonOptionalFieldDeletedEventHandler(ByVal optionalFieldID As Guid, ByVal e As System.EventArgs)

        Public Shared Event PersonOptionalFieldDeleted As PersonOptionalFieldDeletedEventHandler
        ''' <summary>
        ''' Row_Changed raises this with the added row and passes its DataRowChangeEventArgs as the
        ''' EventArgs.
        ''' </summary>
        Public Delegate Sub PersonOptionalFieldAddedEventHandler(ByVal row As DataRow, ByVal e As EventArgs)

        Public Shared Event PersonOptionalFieldAdded As PersonOptionalFieldAddedEventHandler
        Public Delegate Sub ModifiedPersonOptionalFieldRemovedEventHandler(ByVal row As DataRow)

        Public Shared Event ModifiedPersonOptionalFieldRemoved As ModifiedPersonOptionalFieldRemovedEventHandler
        ''' <summary>
        ''' Shared field initializers run before this constructor, so table already exists when its
        ''' handlers are attached. Deletions are routed to Row_Changed too, but that method acts
        ''' only on adds.
        ''' </summary>
        Shared Sub New()
            AddHandler table.RowChanged, AddressOf Row_Changed
            AddHandler table.RowDeleted, AddressOf Row_Changed
            AddHandler CommonOptionalField.OptionalFieldDeleted, AddressOf OptionalFieldDeleted
        End Sub
        ''' <summary>
        ''' Selects only the person's rows that have no site, inserts and updates through stored
        ''' procedures, and deletes with inline SQL. Only the select command is given a connection
        ''' here; Populate opens and closes it around each fill.
        ''' </summary>
        Private Shared Function CreatePersonOptionalFieldsDataAdapter() As DbDataAdapter
            CreatePersonOptionalFieldsDataAdapter = Common.GetNewDataAdapter()
            Dim deleteCommand As DbCommand = Common.GetNewCommand(CommandSource.Code)
            Dim insertCommand As DbCommand = Common.GetNewCommand(CommandSource.Code)
            Dim selectCommand As DbCommand = Common.GetNewCommand(CommandSource.Code)
            Dim updateCommand As DbCommand = Common.GetNewCommand(CommandSource.Code)

            selectCommand.CommandText = "SELECT * FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND Site_ID IS NULL"
            selectCommand.Connection = Common.GetNewConnection
            selectCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            CreatePersonOptionalFieldsDataAdapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertPersonOptionalFields"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input))
            CreatePersonOptionalFieldsDataAdapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdatePersonOptionalFields"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The original ID and RowVersion identify the row as it was read, so a concurrent
            ' change is detected rather than overwritten. A new row has no RowVersion, so its retry
            ' as an update in Save matches on the ID alone.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            CreatePersonOptionalFieldsDataAdapter.UpdateCommand = updateCommand

            ' Matching on both the original ID and RowVersion means a row changed since it was
            ' read affects zero rows, which a DbDataAdapter reports as a concurrency conflict
            ' instead of deleting it.
            deleteCommand.CommandText = "DELETE FROM PersonOptionalFields WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            CreatePersonOptionalFieldsDataAdapter.DeleteCommand = deleteCommand

        End Function
        ''' <summary>
        ''' workingTable defaults to the cached table. When keepChanges is set, the rows the caller
        ''' wants to survive a reload are the ones whose IDs are in modifiedIDs.
        ''' </summary>
        Public Overloads Shared Sub Populate(ByVal personID As System.Guid, ByVal workingTable As DataTable, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As System.Collections.Generic.List(Of System.Guid) = Nothing)
            ' Returns without touching workingTable once an earlier call has marked the database
            ' unreachable.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
            ' The schema is fetched only when the cached table has no columns; if that fetch
            ' fails, the method does nothing more.
            If table.Columns.Count = 0 AndAlso Not Valvivio.DAL.Common.FillSchema(table) Then Exit Sub
            If workingTable Is Nothing Then workingTable = table

            ' Lets Fill add columns the cached schema lacks; the Merge below ignores such columns,
            ' so they never reach workingTable.
            theAdapter.MissingSchemaAction = MissingSchemaAction.Add
            ' A clone has the schema, including any primary key, but no rows; Rows.Find below
            ' depends on that key.
            Dim tempTable As DataTable = table.Clone
            ' The @Person_ID parameter and the connection are shared by every caller, so without
            ' this lock two threads could swap person IDs between setting the parameter and
            ' filling.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
                Try
                    ' A failed open is logged and marks the database unreachable, so later calls
                    ' return early; workingTable is left as it was.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' Fill leaves an already open connection open, so Finally closes it even when
                    ' Fill throws; the exception still propagates.
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' Gathers this person's no-site rows in their original form (unchanged, modified or
            ' deleted) and then adds the deleted rows, so a deleted row can be listed twice.
            Dim existingRows As New List(Of DataRow)(workingTable.Select(String.Format("Person_ID = '{0}' AND Site_ID is null", personID), Nothing, DataViewRowState.OriginalRows))
            existingRows.AddRange(workingTable.Select(String.Format("Person_ID = '{0}' AND Site_ID is null", personID), Nothing, DataViewRowState.Deleted))
            For Each row As DataRow In existingRows
                ' The second listing of a row removed on its first pass is already detached and is
                ' skipped here.
                If row.RowState = DataRowState.Detached Then Continue For
                ' A deleted row has no current version, and a modified row's current ID may differ
                ' from the stored one, so both are looked up by their original ID.
                Dim versionToDetermineEditStatusBy As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                ' match is the freshly read database row with the same ID, or Nothing if the
                ' database no longer has that row.
                Dim match As DataRow = tempTable.Rows.Find(row.Item("ID", versionToDetermineEditStatusBy))
                If match Is Nothing And Not row.RowState = DataRowState.Added Then
                    ' The row is gone from the database. It is kept only when keepChanges is set
                    ' and its ID is in modifiedIDs; otherwise it is reported and removed.
                    If keepChanges And (Not modifiedIDs Is Nothing AndAlso modifiedIDs.Contains(CType(row.Item("ID", versionToDetermineEditStatusBy), System.Guid))) Then
                        Dim originalRow As DataRow = workingTable.Rows.Find(row.Item("ID", versionToDetermineEditStatusBy))
                        If Not originalRow Is Nothing Then
                            'add a new row with the appropriate value. We will need to undo both the add and the delete command
                            Dim originalValue As String = CStr(originalRow.Item("Value"))
                            ' RejectChanges brings the row back to Unchanged (undoing a delete or
                            ' an edit), which SetAdded requires. The row is then queued as an
                            ' insert carrying the value read before the reject.
                            originalRow.RejectChanges()
                            originalRow.SetAdded()
                            originalRow.Item("Value") = originalValue
                        End If
                    Else
                        'We would reach this as a result of a successful delete action
                        'or a delete that was pending from another user. In any case if there were modifications then warn the user
                        RaiseEvent PersonOptionalFieldDeleted(CType(row.Item("ID", DataRowVersion.Original), Guid), New EventArgs)
                        ' Removing the row detaches it outright rather than marking it deleted, so
                        ' nothing is sent to the database for it.
                        workingTable.Rows.Remove(row)
                    End If
                ElseIf Not match Is Nothing Then
                    ' These conditions leave only Modified rows. Copying the local value onto the
                    ' fetched row makes the Merge give the working row the database's latest
                    ' original values with the local value still pending as its current value.
                    If keepChanges AndAlso Not row.RowState = DataRowState.Unchanged And Not row.RowState = DataRowState.Added And Not row.RowState = DataRowState.Detached And Not row.RowState = DataRowState.Deleted Then
                        'For the case of an add the story is different. An exception is dealt with differently.
                        match.Item("Value") = row.Item("Value")
                    End If
                End If
            Next
            ' Serializes merges into the same table; any other code editing workingTable must lock
            ' the same object to be covered.
            SyncLock workingTable
                ' With preserveChanges False, the fetched values replace the local ones for every
                ' matching ID, except where the steps above arranged otherwise.
                workingTable.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    ' A row created with NewRow and added with Rows.Add has only a current
                    ' version, so it raises no event; only rows that arrive with an original
                    ' version do.
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent PersonOptionalFieldAdded(e.Row, e)
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' For a person in the common table, rows are loaded into the shared cached table and the
        ''' returned objects wrap those rows. Any other person gets a private clone, so the cache is
        ''' untouched.
        ''' </summary>
        Public Shared Function GetOptionalFieldValues(ByVal person As Global.Valvivio.Person) As IEnumerable(Of PersonOptionalField)
            'Get common fields that do not have any site value
            If person.IsInCommonTable Then
                Populate(person.ID, table)
                ' The query is deferred: the filter runs and new PersonOptionalField objects are
                ' built each time the caller enumerates the result, so it sees the table as it is
                ' at that moment.
                Return From row As DataRow In table
                Where row.Item("Person_ID").Equals(person.ID) And IsDBNull(row.Item("Site_ID"))
                Select New PersonOptionalField(row, person)
            End If

            Dim tempTable As DataTable = table.Clone
            Populate(person.ID, tempTable)
            Return From row As DataRow In tempTable
            Where row.Item("Person_ID").Equals(person.ID) And IsDBNull(row.Item("Site_ID"))
            Select New PersonOptionalField(row, person)

        End Function
        ''' <summary>
        ''' Returns an empty table with the cached schema, suitable as a working table for Populate
        ''' or Create.
        ''' </summary>
        Public Shared Function GetTableCopy() As DataTable
            Return table.Clone
        End Function
        ''' <summary>
        ''' Persons in the common table get their row from the shared helper. Everyone else gets a
        ''' detached row from workingTable with only a new ID set; Save adds it to its table, and
        ''' the caller fills in the other columns.
        ''' </summary>
        Public Overloads Shared Function Create(ByVal person As Global.Valvivio.Person, ByVal workingTable As DataTable) As DataRow
            If person.IsInCommonTable Then Return Valvivio.DAL.Common.CreateRow(tableName)
            Dim row As DataRow = workingTable.NewRow
            row.Item("ID") = System.Guid.NewGuid
            Return row
        End Function
        Public Overloads Shared Sub Delete(ByVal row As DataRow)
            Valvivio.DAL.Common.DeleteRow(row)
        End Sub
        ''' <summary>
        ''' Removes every stored value for the listed optional fields, for all persons and sites,
        ''' inside the caller's transaction. An empty list builds nothing and runs no command.
        ''' </summary>
        Public Overloads Shared Sub Delete(ByVal transaction As System.Data.Common.DbTransaction, ByVal ids As List(Of System.Guid))
            If transaction Is Nothing Then Throw New ArgumentNullException("conn", "Please provide a transaction")
            Dim builder As New Text.StringBuilder
            For Each id As Guid In ids
                builder.Append($"'{id.ToString()}',")
            Next
            If builder.Length > 0 Then


                ' Drops the trailing comma, so two IDs turn 'a','b', into 'a','b' for the IN list.
                builder.Remove(builder.Length - 1, 1)
                Using cmd As DbCommand = Common.GetNewCommand(CommandSource.Code)
                    cmd.CommandText = $"DELETE FROM PersonOptionalFields WHERE OptionalField_ID In ({builder.ToString()})"
                    cmd.Connection = transaction.Connection
                    cmd.Transaction = transaction
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub
        ''' <summary>
        ''' A new row that was never added to its table is added first, so the adapter sees it as
        ''' Added and runs the insert.
        ''' </summary>
        Public Overloads Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
            If row.RowState = DataRowState.Detached And Not row.HasVersion(DataRowVersion.Original) Then row.Table.Rows.Add(row)
            Try
                Valvivio.DAL.Common.Save(row, theAdapter, transaction)
            Catch ex As SqlClient.SqlException
                ' A failed insert is retried as an update on the assumption that the row already
                ' exists. Failures on rows in any other state are rethrown unchanged.
                If row.RowState = DataRowState.Added Then
                    ' AcceptChanges sets the original version equal to the current one, so
                    ' @Original_ID gets the row's own ID; SetModified then makes the adapter
                    ' choose the update command.
                    row.AcceptChanges()
                    row.SetModified()
                    Try
                        Valvivio.DAL.Common.Save(row, theAdapter, transaction)
                    Catch ex1 As SqlClient.SqlException
                        ' SetAdded requires an Unchanged row, so the row is accepted first and
                        ' then put back to Added. A later Save will again try the insert, and the
                        ' retry's error is the one rethrown.
                        row.AcceptChanges()
                        row.SetAdded()
                        Throw ex1
                    End Try
                Else
                    Throw ex
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Reads the shared dataset's table rather than the cached field. Deleted rows are excluded
        ''' because reading Item on a deleted row's current version throws.
        ''' </summary>
        Public Overloads Shared Function GetMaxRowVersion(ByVal personID As Guid) As Long
            Return Valvivio.DAL.Common.GetMaxRowVersion(From r As DataRow In Valvivio.DAL.Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r.Item("Person_ID"), personID) AndAlso IsDBNull(r.Item("Site_ID")))
        End Function
        Public Overloads Shared Function Find(ByVal personID As Guid, ByVal optionalFieldID As Guid, ByVal siteID As Guid) As DataRow
            ' Rows are matched on all three values; deleted rows are skipped.
            Return (From r As DataRow In Valvivio.DAL.Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r.Item("Person_ID"), personID) AndAlso Object.Equals(r.Item("OptionalField_ID"), optionalFieldID) AndAlso Object.Equals(r.Item("Site_ID"), siteID)).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Returns True when any person, at any site or none, has a value for the field. False also
        ''' comes back when the connection cannot be opened, and that case marks the database
        ''' unreachable.
        ''' </summary>
        Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
            'If we have deleted a field from the list then check that it isn't assigned to any person in the person optional fields table
            Using conn As DbConnection = Valvivio.DAL.Common.GetNewConnection
                Using cmd As DbCommand = Valvivio.DAL.Common.GetNewCommand(CommandSource.Code)
                    cmd.CommandText = "SELECT ID FROM PersonOptionalFields WHERE OptionalField_ID = @ID"
                    cmd.Connection = conn
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        ' Only the existence of a row matters, so no row is read.
                        If reader.HasRows Then
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End Function
        Private Shared Sub OptionalFieldDeleted(ByVal ID As Guid, ByVal e As System.EventArgs)
            ' Added rows have no original version and deleted rows have no current one, so each
            ' row is matched on whichever exists; a row whose field ID was edited is matched on
            ' the value loaded from the database.
            Dim matches = From r As DataRow In ds.Tables(tableName) Where CType(r.Item("OptionalField_ID", If(r.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)), Guid) = ID Select r
            ' ToList takes a snapshot first, because removing rows while enumerating the live
            ' query would change the collection under it. Remove detaches the rows, so no deletes
            ' are sent to the database for them.
            For Each match As DataRow In matches.ToList
                ds.Tables(tableName).Rows.Remove(match)
            Next
        End Sub
        ''' <summary>
        ''' Returns the name and value pairs for all of the person's fields, with site values
        ''' included, joined to OptionalField for the names. The result stays Nothing when the fill
        ''' raises a SqlException, and a failed open propagates to the caller.
        ''' </summary>
        Public Shared Function GetExistingValuesByPerson(ByVal personID As Guid)
            Dim Source As DataRowCollection = Nothing
            Using conn As DbConnection = Common.GetNewConnection
                Dim ds As System.Data.DataSet = New DataSet()
                Dim query As String = String.Empty
                query = String.Format("SELECT OptionalField.Name, PersonOptionalFields.Value  FROM PersonOptionalFields INNER JOIN [OptionalField] ON [OptionalField].ID = PersonOptionalFields.OptionalField_ID WHERE Person_ID = '{0}' ", personID)
                conn.Open()
                Try
                    ' The connection is already open, so Fill leaves it open; disposing conn
                    ' closes it.
                    Using da As DbDataAdapter = Common.GetNewDataAdapter(query, conn, CommandSource.Code)
                        da.Fill(ds)
                        Source = ds.Tables(0).Rows
                    End Using
                Catch ex As System.Data.SqlClient.SqlException

                End Try
            End Using
            Return Source

        End Function
        ''' <summary>
        ''' Returns each distinct value of the field across all persons and sites, most used first,
        ''' with ties in value order. For example, values A, A, B, C, C, C come back as C, A, B. The
        ''' list is empty when the database is unreachable.
        ''' </summary>
        Public Overloads Shared Function GetExistingValues(ByVal optionalfield_ID As Guid) As List(Of Object)
            Dim tmp As New List(Of Object)
            If Not DbExtensions.DatabaseState.CanConnect Then Return tmp
            'get values srtd by desc count
            Dim query As String = "SELECT [Value] FROM	[PersonOptionalFields] WHERE	[OptionalField_ID] = @OptionalField_ID GROUP BY [Value] ORDER BY COUNT(*) DESC, [Value]"

            Using conn As DbConnection = Valvivio.DAL.Common.GetNewConnection
                Using cmd As DbCommand = Valvivio.DAL.Common.GetNewCommand(query, conn, CommandSource.Code)
                    cmd.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", optionalfield_ID))
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return tmp
                    End Try
                    ' CloseConnection closes the connection as soon as the reader is disposed.
                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While reader.Read
                            tmp.Add(reader.GetValue(0))
                        End While
                    End Using
                End Using
            End Using
            Return tmp
        End Function
        ''' <summary>
        ''' Same ordering as the single-argument overload, limited to one site. Rows with a null
        ''' Site_ID never equal the parameter, so common values are not counted.
        ''' </summary>
        Public Overloads Shared Function GetExistingValues(ByVal optionalfield_ID As Guid, ByVal site_ID As Guid) As List(Of Object)
            Dim tmp As New List(Of Object)
            If Not DbExtensions.DatabaseState.CanConnect Then Return tmp
            'get values srtd by desc count
            Dim query As String = "SELECT [Value] FROM	[PersonOptionalFields] WHERE	[OptionalField_ID] = @OptionalField_ID AND [Site_ID] = @Site_ID GROUP BY [Value] ORDER BY COUNT(*) DESC, [Value]"

            Using conn As DbConnection = Valvivio.DAL.Common.GetNewConnection
                Using cmd As DbCommand = Valvivio.DAL.Common.GetNewCommand(query, conn, CommandSource.Code)
                    cmd.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", optionalfield_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site_ID))
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return tmp
                    End Try
                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                        While reader.Read
                            tmp.Add(reader.GetValue(0))
                        End While
                    End Using
                End Using
            End Using
            Return tmp
        End Function
        Public Shared Sub BulkUpdate(ByVal settings As OptionalFieldsBulkUpdateSettings, ByVal principalID As Guid, ByVal transaction As System.Data.Common.DbTransaction)
            ' The command is built from the transaction's connection, so a transaction is
            ' required; committing or rolling back is left to the caller.
            Using com As DbCommand = transaction.Connection.CreateCommand
                com.Transaction = transaction
                com.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
                com.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
                com.Parameters.Add(CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
                com.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, principalID))
                'We want this to execute site added first so if we get a pk violation on the site added we might be able to ignore it
                'the reason for doing this is because the order of setting these is important we want the site version to supercede
                If settings.SiteOptionalFieldsUpdateSettings.Count > 0 Then
                    ' Only the first entry's site is used, so every site field in one call is
                    ' written for that single site. @Site_ID is declared only when site fields
                    ' exist, and only the site statements use it.
                    com.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", settings.SiteOptionalFieldsUpdateSettings(0).Site.ID))
                End If
                ' One command is reused for every statement: its text and parameter values are
                ' swapped before each execution, and all of them run in the same transaction.
                For Each id As Guid In settings.PersonIDs
                    com.Parameters("@Person_ID").Value = id
                    For Each optionalFieldSettings As OptionalFieldsUpdateSettings In settings.SiteOptionalFieldsUpdateSettings
                        ' A setting with a non-null FieldValue and EditValue set inserts or
                        ' updates. Any other setting, including one with EditValue False, deletes
                        ' that person's value for the field at this site.
                        If optionalFieldSettings.EditValue And optionalFieldSettings.FieldValue IsNot Nothing Then
                            ' The existence check and the update match on Site_ID, so only the
                            ' row for this person, field and site is updated in place, and at most
                            ' one row per person, field and site is ever inserted here.
                            com.CommandText = "IF NOT EXISTS (SELECT 1 FROM PersonOptionalFields                WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID AND Site_ID = @Site_ID)    INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Site_ID, Value)    VALUES (NEWID(), @Person_ID, @OptionalField_ID, @Site_ID, @Value) ELSE    UPDATE PersonOptionalFields SET Value = @Value    WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID AND Site_ID = @Site_ID;"
                            com.Parameters("@Value").Value = optionalFieldSettings.FieldValue
                        Else
                            com.CommandText = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID AND Site_ID = @Site_ID;"
                            ' Keeps every declared parameter assigned, because all of them are
                            ' sent with each statement even when the SQL does not use them.
                            com.Parameters("@Value").Value = String.Empty
                        End If
                        com.Parameters("@OptionalField_ID").Value = optionalFieldSettings.OptionalFieldID
                        com.ExecuteNonQuery()
                    Next

                    For Each optionalFieldSettings As OptionalFieldsUpdateSettings In settings.CommonOptionalFieldsUpdateSettings
                        If optionalFieldSettings.EditValue And optionalFieldSettings.FieldValue IsNot Nothing Then
                            ' The inserted row leaves Site_ID null, so it becomes a common value.
                            com.CommandText = "IF NOT EXISTS (SELECT 1 FROM PersonOptionalFields                WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID)    INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Value)    VALUES (NEWID(), @Person_ID, @OptionalField_ID, @Value) ELSE    UPDATE PersonOptionalFields SET Value = @Value    WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID;"
                            com.Parameters("@Value").Value = optionalFieldSettings.FieldValue
                        Else
                            com.CommandText = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID;"
                            com.Parameters("@Value").Value = String.Empty
                        End If
                        com.Parameters("@OptionalField_ID").Value = optionalFieldSettings.OptionalFieldID
                        com.ExecuteNonQuery()
                    Next
                    'Update the person's last update fields
                    com.CommandText = "UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = @Person_ID;"
                    com.ExecuteNonQuery()

                Next
                If settings.SiteOptionalFieldsUpdateSettings.Count > 0 Then
                    ' The LEFT JOIN with an IS NULL check finds person and site pairs that have
                    ' values but no PersonSettingsBySite row, and DISTINCT turns several values
                    ' for one person into a single insert. This covers every such person at the
                    ' site, not only those in this call.
                    com.CommandText = "INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) SELECT DISTINCT PersonOptionalFields.Person_ID, PersonOptionalFields.Site_ID FROM PersonOptionalFields LEFT JOIN PersonSettingsBySite ON PersonSettingsBySite.Person_ID = PersonOptionalFields.Person_ID    AND PersonSettingsBySite.Site_ID = PersonOptionalFields.Site_ID WHERE PersonSettingsBySite.Site_ID IS NULL AND PersonOptionalFields.Site_ID = @Site_ID;"
                    com.ExecuteNonQuery()
                End If
            End Using
        End Sub
    End Class
End Namespace
