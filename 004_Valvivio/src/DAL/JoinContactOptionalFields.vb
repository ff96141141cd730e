Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The optional fields shown for each response instruction contact (table ContactOptionalFields,
''' keyed on Contact_ID and OptionalField_ID).
''' </summary>
Friend Class JoinContactOptionalFields
    ''' <summary>
    ''' Both events are Shared, so each subscriber hears about every contact. Populate raises them
    ''' only after its table lock is released.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal contactID As Guid, ByVal optionalFieldID As Guid)
    Public Shared Event RowDeletedEvent(ByVal contactID As Guid, ByVal optionalFieldID As Guid)

    ''' <summary>
    ''' Only AddRow uses this name to find the shared table; the command texts below write the table
    ''' name out themselves.
    ''' </summary>
    Private Shared tableName As String = "ContactOptionalFields"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so the adapter already
    ''' exists when the table and its schema are loaded.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        ' The schema may come back without columns. Every method checks Columns.Count = 0, and
        ' Populate and Create retry FillSchema.
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        selectCommand.CommandText = "SELECT * FROM ContactOptionalFields WHERE Contact_ID = @Contact_ID"
        selectCommand.Connection = GetNewConnection()
        ' The source column is empty because Populate sets this value directly for each call; no
        ' row column is bound to it.
        selectCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        ' The trailing SELECT returns the RowVersion the server gave the new pair, so the inserted
        ' row carries it.
        insertCommand.CommandText = "INSERT INTO ContactOptionalFields (Contact_ID, OptionalField_ID) VALUES (@Contact_ID, @OptionalField_ID); " &
                                    "SELECT [RowVersion] FROM ContactOptionalFields WHERE Contact_ID = @Contact_ID AND OptionalField_ID = @OptionalField_ID"
        insertCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        ' There is no update command, so a pair is only ever inserted or deleted. The delete
        ' matches the pair by its original key values.
        deleteCommand.CommandText = "DELETE FROM ContactOptionalFields WHERE Contact_ID = @Original_Contact_ID AND OptionalField_ID = @Original_OptionalField_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function

    ''' <summary>
    ''' Reloads the contact's rows. Rows gone from the database leave the table (RowDeletedEvent)
    ''' unless they are local additions; new rows raise RowAddedEvent. With keepChanges and
    ''' wasModified, local changes stay and nothing is reloaded.
    ''' </summary>
    Public Shared Sub Populate(ByVal contactID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return
        ' When the caller has unsaved edits and wants to keep them, the method returns before any
        ' read. Local rows stay untouched and no event is raised.
        If keepChanges AndAlso wasModified Then Return

        Dim newTable As DataTable = table.Clone
        ' The adapter, its parameter and its connection are shared by all callers. Setting the
        ' contact and filling must therefore happen as one step under the lock.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Contact_ID").Value = contactID
            ' If the connection cannot be opened, the method returns with the cache unchanged.
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        Dim removed As New List(Of Guid)
        Dim added As New List(Of Guid)
        SyncLock table
            ' The loop works on a snapshot because it removes rows from the collection it walks.
            For Each row As DataRow In table.Rows.Cast(Of DataRow).ToArray
                ' Only Unchanged rows of this contact can be dropped. Added, Modified and Deleted
                ' rows stay even when the database no longer holds their pair.
                If row.RowState <> DataRowState.Unchanged OrElse Not Object.Equals(row("Contact_ID"), contactID) Then Continue For
                ' The clone copies the primary key, so Find works on newTable.
                If newTable.Rows.Find(New Object() {row("Contact_ID"), row("OptionalField_ID")}) Is Nothing Then
                    removed.Add(CType(row("OptionalField_ID"), Guid))
                    table.Rows.Remove(row)
                End If
            Next
            ' This runs before Merge, so it counts only pairs the cache does not yet hold. A pair
            ' already present, such as a local addition, raises no RowAddedEvent.
            For Each newRow As DataRow In newTable.Rows
                If table.Rows.Find(New Object() {newRow("Contact_ID"), newRow("OptionalField_ID")}) Is Nothing Then added.Add(CType(newRow("OptionalField_ID"), Guid))
            Next
            table.Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Example: the cache holds fields A and B, and the database now holds B and C. A is
        ' removed and raises RowDeletedEvent; C raises RowAddedEvent. Handlers run outside the
        ' lock.
        For Each fieldID As Guid In removed
            RaiseEvent RowDeletedEvent(contactID, fieldID)
        Next
        For Each fieldID As Guid In added
            RaiseEvent RowAddedEvent(contactID, fieldID)
        Next
    End Sub

    ''' <summary>
    ''' The optional fields shown for the contact: common fields and the site's fields.
    ''' </summary>
    Public Shared Function GetContactOptionalFields(ByVal site As Global.Valvivio.Site, ByVal contactID As Guid) As IEnumerable(Of Global.Valvivio.OptionalField)
        ' Populate runs with its defaults, so fetched values replace local edits of the same pair.
        Populate(contactID)
        ' While the schema is missing, for example with no connection, the contact has no fields.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.OptionalField)()

        ' Deleted rows are skipped because reading their current values throws.
        Dim fieldIDs As List(Of Guid) = (From row As DataRow In table.Rows
                                         Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Contact_ID"), contactID)
                                         Select CType(row("OptionalField_ID"), Guid)).ToList
        ' An ID found in neither list is dropped. Common fields come first; with no site, only
        ' common fields are returned.
        Dim candidates As IEnumerable(Of Global.Valvivio.OptionalField) = ApplicationSettings.CommonOptionalFields
        If site IsNot Nothing Then candidates = candidates.Concat(site.OptionalFields)
        Return (From field In candidates Where fieldIDs.Contains(field.ID)).ToList
    End Function

    ''' <summary>
    ''' A new detached row; it joins the table through Add or Save.
    ''' </summary>
    Public Shared Function Create(ByVal contactID As Guid, ByVal optionalFieldID As Guid) As DataRow
        ' The schema is retried so that NewRow has the key columns to fill.
        If table.Columns.Count = 0 Then FillSchema(table)
        Dim row As DataRow = table.NewRow
        row("Contact_ID") = contactID
        row("OptionalField_ID") = optionalFieldID
        Return row
    End Function

    Public Shared Function Find(ByVal contactID As Guid, ByVal optionalFieldID As Guid) As DataRow
        ' Rows.Find throws on a table without a primary key, so an unloaded schema gives Nothing
        ' instead.
        If table.PrimaryKey.Length = 0 Then Return Nothing
        Return table.Rows.Find(New Object() {contactID, optionalFieldID})
    End Function

    ''' <summary>
    ''' Adds a detached row unless the table holds that pair already.
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        If row IsNot Nothing Then DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row Is Nothing Then Return
        ' A row that joins the table becomes Added, so the adapter inserts it. A deleted row goes
        ' through the delete command.
        If row.RowState = DataRowState.Detached Then AddRow(row, tableName, True)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        If row IsNot Nothing Then Common.AcceptChanges(row)
    End Sub
End Class
End Namespace
