' Keeps person optional-field values that belong to a site (PersonOptionalFields rows whose
' Site_ID is not null) in a shared DataTable, and moves them to and from the database. The shared
' fields build one data adapter and one table when the class first loads. Populate loads rows into
' a cloned table, reconciles local rows that have left the database, then merges the result into
' the working table; Save writes one row through the same adapter. The shared constructor hooks
' the table's row events and the site/optional-field join events and re-raises them as this
' class's events. Bulk deletes run SQL directly on a connection the caller passes in.
Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports System.Text

Namespace DAL
Friend Class PersonOptionalFieldsSite
    ''' <summary>
    ''' In VB the shared field initializers run before this body, so table already exists when its
    ''' events are hooked here.
    ''' </summary>
    Shared Sub New()
        ' Both events go to Row_Changed, which reacts only to the Add action.
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
        AddHandler JoinSiteOptionalFields.OptionalFieldSiteRemoved, AddressOf SiteOptionalFieldRemoved
        AddHandler JoinSiteOptionalFields.OptionalFieldSiteAdded, AddressOf SiteOptionalFieldAdded
    End Sub

    ''' <summary>
    ''' Builds the four adapter commands. Select loads one person's site-bound rows, insert writes
    ''' all five columns, and update and delete find the row by its loaded (Original) ID.
    ''' </summary>
    Private Shared Function CreatePersonOptionalFieldsDataAdapter() As System.Data.Common.DbDataAdapter
        Dim theAdapter As System.Data.Common.DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim insertCommand As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim updateCommand As System.Data.Common.DbCommand = GetNewCommand(90)
        Dim deleteCommand As System.Data.Common.DbCommand = GetNewCommand(90)

        ' 
        ' selectCommand
        ' 
        selectCommand.CommandText = "SELECT * FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND Site_ID IS NOT NULL"
        ' Only the select command gets a connection here; Populate opens and closes it around each
        ' Fill.
        selectCommand.Connection = GetNewConnection()

        ' The value is set on each Populate call, inside the lock on this command.
        Dim selectCommandParameter1 As System.Data.Common.DbParameter = CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input)
        selectCommand.Parameters.Add(selectCommandParameter1)

        theAdapter.SelectCommand = selectCommand

        ' 
        ' insertCommand
        ' 
        insertCommand.CommandText = "INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Site_ID, Value) VALUES (@ID, @Person_ID, @OptionalField_ID, @Site_ID, @Value)"

        Dim insertCommandParameter1 As System.Data.Common.DbParameter = CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input)
        insertCommand.Parameters.Add(insertCommandParameter1)
        Dim insertCommandParameter2 As System.Data.Common.DbParameter = CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input)
        insertCommand.Parameters.Add(insertCommandParameter2)
        Dim insertCommandParameter3 As System.Data.Common.DbParameter = CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input)
        insertCommand.Parameters.Add(insertCommandParameter3)
        Dim insertCommandParameter5 As System.Data.Common.DbParameter = CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input)
        insertCommand.Parameters.Add(insertCommandParameter5)
        Dim insertCommandParameter6 As System.Data.Common.DbParameter = CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input)
        insertCommand.Parameters.Add(insertCommandParameter6)

        theAdapter.InsertCommand = insertCommand

        ' 
        ' updateCommand
        ' 
        updateCommand.CommandText = "UPDATE PersonOptionalFields SET    Person_ID = @Person_ID, OptionalField_ID = @OptionalField_ID, Site_ID = @Site_ID, Value = @Value WHERE  ID = @Original_ID AND (@Original_RowVersion IS NULL OR [RowVersion] = @Original_RowVersion)"

        Dim updateCommandParameter1 As System.Data.Common.DbParameter = CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter1)
        Dim updateCommandParameter2 As System.Data.Common.DbParameter = CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter2)
        Dim updateCommandParameter3 As System.Data.Common.DbParameter = CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter3)
        Dim updateCommandParameter4 As System.Data.Common.DbParameter = CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter4)
        ' The update matches on the loaded ID and RowVersion; if the row changed in the database
        ' since loading, no row is affected and the adapter raises a concurrency error. A new row
        ' has no RowVersion, so its retry as an update in Save matches on the ID alone.
        Dim updateCommandParameter5 As System.Data.Common.DbParameter = CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter5)
        Dim updateCommandParameter6 As System.Data.Common.DbParameter = CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input)
        updateCommand.Parameters.Add(updateCommandParameter6)

        theAdapter.UpdateCommand = updateCommand


        '
        ' deleteCommand
        ' 
        deleteCommand.CommandText = "DELETE FROM PersonOptionalFields WHERE ID = @Original_ID"

        Dim deleteCommandParameter1 As System.Data.Common.DbParameter = CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input)

        deleteCommand.Parameters.Add(deleteCommandParameter1)

        Dim deleteCommandParameter2 As System.Data.Common.DbParameter = CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input)

        deleteCommand.Parameters.Add(deleteCommandParameter2)

        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

    Delegate Sub PersonOptionalFieldDeletedEventHandler(ByVal id As System.Guid, ByVal e As EventArgs)
    Shared Event PersonOptionalFieldDeleted As PersonOptionalFieldDeletedEventHandler
    Delegate Sub PersonOptionalFieldAddedEventHandler(ByVal row As System.Data.DataRow, ByVal e As EventArgs)
    Shared Event PersonOptionalFieldAdded As PersonOptionalFieldAddedEventHandler
    Delegate Sub ModifiedPersonOptionalFieldRemovedEventHandler(ByVal row As System.Data.DataRow)
    Shared Event ModifiedPersonOptionalFieldRemoved As ModifiedPersonOptionalFieldRemovedEventHandler


    ''' <summary>
    ''' Must stay declared above table: shared initializers run in textual order, and
    ''' CreateTableAndFillSchema reads tableName.
    ''' </summary>
    Private Shared tableName As String = "PersonOptionalFieldsSite"
    Shared theAdapter As System.Data.Common.DbDataAdapter = CreatePersonOptionalFieldsDataAdapter()
    Shared table As System.Data.DataTable = CreateTableAndFillSchema(tableName, "PersonOptionalFields")

    ''' <summary>
    ''' Refreshes one person's site rows in workingTable, or in the shared table when none is
    ''' passed. It returns without changes when the database can't be reached or the schema can't be
    ''' loaded. When keepChanges is set, local edits survive the refresh, and rows listed in
    ''' modifiedIDs that were deleted in the database are re-created as new rows.
    ''' </summary>
    Public Shared Sub Populate(ByVal personID As Guid, ByVal workingTable As DataTable, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of System.Guid) = Nothing)
        If DatabaseState.CanConnect = False Then Return
        If table.Columns.Count = 0 Then
            If FillSchema(table) = False Then
                Return
            End If
        End If


        If workingTable Is Nothing Then workingTable = table
        ' Lets Fill add columns the clone lacks. The setting stays on the shared adapter for later
        ' callers.
        theAdapter.MissingSchemaAction = MissingSchemaAction.Add

        ' The clone has the schema and primary key but no rows, so Rows.Find below works on
        ' freshly fetched data.
        Dim destTable As DataTable = workingTable.Clone
        ' Locking the shared select command stops two threads from swapping the parameter value or
        ' sharing the connection mid-Fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As System.Exception
                LogError(ex.ToString)
                ' Later Populate calls then return at the first check instead of retrying the
                ' connection.
                DatabaseState.CanConnect = False
                Return
            End Try

            Try
                theAdapter.Fill(destTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        ' OriginalRows covers unchanged, modified and deleted rows, so the next Select can list a
        ' deleted row a second time.
        Dim curRows As New List(Of DataRow)(workingTable.Select(String.Format("Person_ID = '{0}' AND Not(Site_ID is null)", personID), Nothing, DataViewRowState.OriginalRows))
        curRows.AddRange(workingTable.Select(String.Format("Person_ID = '{0}' AND NOT(Site_ID is null)", personID), Nothing, DataViewRowState.Deleted))

        For Each _dr As DataRow In curRows
            ' A row already removed on its first appearance in the list is detached by then and is
            ' skipped.
            If _dr.RowState = DataRowState.Detached Then Continue For
            ' Deleted rows have no current version, and modified rows may have a changed ID, so
            ' the key is read from the Original version.
            Dim rowVer As DataRowVersion = If(_dr.RowState = DataRowState.Deleted Or _dr.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            Dim newRow As DataRow = destTable.Rows.Find(_dr("ID", rowVer))
            ' The row existed locally but is no longer in the database.
            If newRow Is Nothing And _dr.RowState <> DataRowState.Added Then
                ' For a kept edit, RejectChanges returns the row to Unchanged, which SetAdded
                ' requires; the edited Value is then put back. Example: Value edited from "A" to
                ' "B" and the row deleted in the database gives an Added row holding "B", which
                ' Save will insert again.
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(_dr("ID", rowVer)) Then
                    Dim curRow As DataRow = workingTable.Rows.Find(_dr("ID", rowVer))
                    If curRow IsNot Nothing Then
                        Dim _text As String = curRow("Value")
                        curRow.RejectChanges()
                        curRow.SetAdded()
                        curRow("Value") = _text
                    End If
                Else
                    ' Listeners are told before the row leaves the table, while its ID is still
                    ' readable.
                    RaiseEvent PersonOptionalFieldDeleted(_dr("ID", DataRowVersion.Original), New System.EventArgs())
                    workingTable.Rows.Remove(_dr)
                End If
            ElseIf newRow IsNot Nothing Then
                ' Only Modified rows get past these state checks. Copying the local Value into the
                ' fetched row marks that row Modified. The Merge with preserveChanges False then
                ' gives the working row the database's original values and RowVersion but keeps
                ' the edited Value, so a later update passes the RowVersion check.
                If keepChanges AndAlso _dr.RowState <> DataRowState.Unchanged And _dr.RowState <> DataRowState.Added And _dr.RowState <> DataRowState.Detached And _dr.RowState <> DataRowState.Deleted Then
                    newRow("Value") = _dr("Value")
                End If
            End If

        Next

        ' Merge matches rows on the ID key. Ignore drops any fetched column the working table
        ' doesn't have.
        SyncLock workingTable
            workingTable.Merge(destTable, False, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Fires PersonOptionalFieldAdded only for added rows that carry an original version. Rows
    ''' created locally and added with Rows.Add have none and don't raise it.
    ''' </summary>
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent PersonOptionalFieldAdded(e.Row, e)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A person in the common table is reloaded into the shared table. Other persons are loaded
    ''' into a private clone. Either way, the result keeps only this site's rows for optional fields
    ''' the site currently has. The query is deferred, so it is evaluated against the table's
    ''' contents when it is enumerated.
    ''' </summary>
    Public Shared Function GetOptionalFieldValues(ByVal person As Global.Valvivio.Person, ByVal site As Global.Valvivio.Site) As IEnumerable(Of PersonOptionalField)
        If person.IsInCommonTable Then
            Populate(person.ID, table)
            Dim opts As New List(Of Guid)(From sopt In site.OptionalFields Select sopt.ID)
            Return From r In table Where r("Person_ID").Equals(person.ID) And Object.Equals(r("Site_ID"), site.ID) And opts.Contains(r("OptionalField_ID")) Select New PersonOptionalField(r, person)

        Else
            Dim destTable As DataTable = table.Clone
            Populate(person.ID, destTable)
            Dim opts As New List(Of Guid)(From sopt In site.OptionalFields Select sopt.ID)
            Return From r In destTable Where r("Person_ID").Equals(person.ID) And Object.Equals(r("Site_ID"), site.ID) And opts.Contains(r("OptionalField_ID")) Select New PersonOptionalField(r, person)
        End If

    End Function

    ''' <summary>
    ''' Returns the schema only, with no rows.
    ''' </summary>
    Public Shared Function GetTableCopy() As DataTable
        Return table.Clone()
    End Function

    ''' <summary>
    ''' For persons outside the common table, the new row gets a fresh ID but is not added to
    ''' workingTable. Save adds such detached rows before writing them.
    ''' </summary>
    Public Shared Function Create(ByVal person As Global.Valvivio.Person, ByVal workingTable As DataTable) As DataRow
        If person.IsInCommonTable = True Then
            Return CreateRow(tableName)
        End If

        Dim row As DataRow = workingTable.NewRow
        row("ID") = Guid.NewGuid
        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Deletes the rows for the given optional fields across all persons and sites. The command has
    ''' no transaction set. An empty list issues no command.
    ''' </summary>
    Public Shared Sub Delete(ByVal conn As Data.Common.DbConnection, ByVal ids As List(Of Guid))
        If conn Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a connection")

        Dim s As New StringBuilder
        Dim id As Guid
        For Each id In ids
            s.Append(String.Format("'{0}',", id.ToString))
        Next

        If s.Length > 0 Then
            ' Drops the trailing comma, so two IDs give "'id1','id2'".
            s.Remove(s.Length - 1, 1)
            Using cmd As Data.Common.DbCommand = GetNewCommand(90)
                cmd.CommandText = String.Format("DELETE FROM PersonOptionalFields WHERE OptionalField_ID In ({0})", s.ToString)
                cmd.Connection = conn

                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Deletes this person's rows whose Site_ID is in ids. It runs inside the caller's transaction.
    ''' </summary>
    Public Shared Sub RemoveSiteRowsPersonNotIn(ByVal conn As Data.Common.DbConnection, ByVal ids As List(Of Guid), ByVal personID As Guid, ByVal tr As Data.Common.DbTransaction)
        If conn Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a connection")

        Dim s As New StringBuilder
        Dim id As Guid
        Using cmd As Data.Common.DbCommand = GetNewCommand(90)
            For Each id In ids
                ' The last ID is written without a trailing comma, which closes the IN list.
                If ids.Last = id Then
                    s.Append(String.Format("'{0}'", id.ToString))
                Else
                    s.Append(String.Format("'{0}',", id.ToString))
                End If
            Next

            cmd.CommandText = String.Format("DELETE FROM PersonOptionalFields WHERE Person_ID = '" & personID.ToString() & "' AND Site_ID IN ({0})", s.ToString)
            cmd.Connection = conn
            cmd.Transaction = tr

            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As Data.Common.DbTransaction)
        ' A new detached row, such as one from Create, must be in a table before the adapter can
        ' insert it.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            row.Table.Rows.Add(row)
        End If

        Try
            Common.Save(row, theAdapter, transaction)
        Catch ex As SqlException
            ' If the insert fails, the row may already exist in the database, so it is retried as
            ' an update. AcceptChanges followed by SetModified gives a Modified row whose Original
            ' ID equals its current ID.
            If row.RowState = DataRowState.Added Then
                row.AcceptChanges()
                row.SetModified()
                Try
                    Common.Save(row, theAdapter, transaction)
                Catch sqlex As SqlException
                    ' Restores the Added state so the caller sees the row as it was before Save,
                    ' then rethrows.
                    row.RejectChanges()
                    row.SetAdded()
                    Throw sqlex
                End Try
            Else
                Throw ex
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Returns the newest row version among the person's non-deleted site rows in the dataset's
    ''' table of this name.
    ''' </summary>
    Friend Shared Function GetMaxRowVersion(ByVal personID As Guid)
        Return Common.GetMaxRowVersion(From r In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Person_ID"), personID) AndAlso Not IsDBNull(r("Site_ID")))
    End Function

    Public Shared Function Find(ByVal personID As Guid, ByVal optionalFieldID As Guid, ByVal siteID As Guid) As DataRow
        ' The table's key is the ID column alone, so the row is matched on the three values.
        Return (From r As DataRow In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso [Object].Equals(r("Person_ID"), personID) AndAlso [Object].Equals(r("OptionalField_ID"), optionalFieldID) AndAlso [Object].Equals(r("Site_ID"), siteID) Select r).FirstOrDefault()
    End Function
    ''' <summary>
    ''' When an optional field is removed from a site, each row with that site and field (by
    ''' original values) is reported as deleted. The rows themselves stay in the table. ToList takes
    ''' a snapshot so handlers may change the table.
    ''' </summary>
    Private Shared Sub SiteOptionalFieldRemoved(ByVal SiteID As Guid, ByVal OptID As Guid)
        For Each row In (From r As DataRow In Common.ds.Tables(tableName) Where r.HasVersion(DataRowVersion.Original) AndAlso [Object].Equals(r("Site_ID", DataRowVersion.Original), SiteID) AndAlso [Object].Equals(r("OptionalField_ID", DataRowVersion.Original), OptID) Select r).ToList
            RaiseEvent PersonOptionalFieldDeleted(row("ID", DataRowVersion.Original), New System.EventArgs)
        Next
    End Sub
    ''' <summary>
    ''' Re-announces existing rows for a site/field pair newly linked in the join. Rows without an
    ''' original version, such as unsaved new ones, are not announced.
    ''' </summary>
    Private Shared Sub SiteOptionalFieldAdded(ByVal SiteID As Guid, ByVal OptID As Guid)
        For Each row In (From r As DataRow In Common.ds.Tables(tableName) Where r.HasVersion(DataRowVersion.Original) AndAlso [Object].Equals(r("Site_ID", DataRowVersion.Original), SiteID) AndAlso [Object].Equals(r("OptionalField_ID", DataRowVersion.Original), OptID) Select r).ToList
            RaiseEvent PersonOptionalFieldAdded(row, New System.EventArgs)
        Next
    End Sub

End Class
End Namespace
