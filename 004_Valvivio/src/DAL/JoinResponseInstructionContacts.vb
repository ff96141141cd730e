' Keeps the links between response instructions and contacts in the shared dataset table and hands
' them out as Contact objects. One shared data adapter, built once with a parameterized select,
' two stored procedures and a delete, loads the rows of one response instruction per call. It
' later writes rows back through Common.Save inside the caller's transaction. Populate has to run
' before the join in GetResponseInstructionContacts can see any rows. Create builds detached rows,
' which Add or Save put into the table, and AcceptChanges commits them after a save. Locks guard
' the shared select command and the cached table, because several threads can reach them.
Imports Valvivio.Enums
Imports System.Data.Common


Namespace DAL
Friend Class JoinResponseInstructionContacts

#Region "Regular"
    Protected Shared tableName As String = "ResponseInstructionContacts"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so the adapter exists
    ''' before the schema table is filled.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        ' Populate checks this table's column count, and when it is zero it tries FillSchema again
        ' before loading.
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Select"
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Only the select command gets a connection in this method; the insert, update and delete
        ' commands are built with none.
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        selectCommand.CommandText = "SELECT * FROM ResponseInstructionContacts WHERE ResponseInstruction_ID = @ResponseInstruction_ID"
        selectCommand.Connection = GetNewConnection()
        ' The parameter value is replaced on every Populate call, so the command only works while
        ' the lock in Populate is held.
        selectCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertResponseInstructionContacts"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateResponseInstructionContacts"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Both columns form the key and can themselves be edited, so the procedure gets the old
        ' values to find the row. Changing Contact_ID from A to B sends @Contact_ID = B and
        ' @Original_Contact_ID = A.
        updateCommand.Parameters.Add(CreateParameter("@Original_ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.UpdateCommand = updateCommand

        ' A row marked deleted only keeps its Original version in ADO.NET, so the delete can bind
        ' nothing but original values.
        deleteCommand.CommandText = "DELETE FROM ResponseInstructionContacts WHERE ResponseInstruction_ID = @Original_ResponseInstruction_ID AND Contact_ID = @Original_Contact_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

    ''' <summary>
    ''' When keepChanges and wasModified are both True, nothing is loaded and the cache stays as it
    ''' is.
    ''' </summary>
    Public Shared Sub Populate(ByVal responseInstructionID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

        ' Returns without loading when the database was already marked unreachable, or when the
        ' table still has no schema and it cannot be fetched.
        If Not DatabaseState.CanConnect Then
            Return
        ElseIf table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            Return
        End If

        If Not (keepChanges And wasModified) Then
            ' This query is deferred, so it runs against the cache only when the filter below
            ' enumerates it. Rows marked deleted are left out.
            Dim owningTableRows = From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("ResponseInstruction_ID"), responseInstructionID)
            ' Clone copies the schema only, so Fill writes into an empty scratch table and not
            ' into the cache.
            Dim freshRows As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID

                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' A failed open clears CanConnect, so later Populate calls return at the first
                    ' check until something sets the flag back.
                    DatabaseState.CanConnect = False
                    Return
                End Try

                Try
                    ' The Finally block closes the connection even when Fill throws; the exception
                    ' still reaches the caller.
                    theAdapter.Fill(freshRows)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Keeps only the fetched rows whose Contact_ID is not already cached for this
            ' instruction, so cached rows with pending edits are not overwritten. For example, if
            ' the cache holds contact A (edited) and the fetch returns A and B, only B is merged.
            Dim accecibleOwningTableRows As New List(Of DataRow)(From row As DataRow In freshRows.Rows Where owningTableRows.FirstOrDefault(Function(x) Equals(x("Contact_ID"), row("Contact_ID"))) Is Nothing)

            SyncLock ds.Tables(tableName)
                ' MissingSchemaAction.Ignore drops fetched columns that the cached table lacks.
                ' keepChanges can still be True here whenever wasModified is False.
                ds.Merge(accecibleOwningTableRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty set when either table has no schema. Otherwise the result is deferred: each
    ''' enumeration re-runs the join on the current cache and builds new Contact objects.
    ''' CurrentPrincipal must be a ValvivioPrincipal on the thread that enumerates, or the cast
    ''' fails.
    ''' </summary>
    Public Shared Function GetResponseInstructionContacts(ByVal responseInstruction As Valvivio.ResponseInstruction) As IEnumerable(Of Valvivio.Contact)
        Populate(responseInstruction.ID)
        ' Loads the contacts that the join below reads from the Contact table.
        Contact.Populate(responseInstruction.ID, False, False)

        ' If either schema failed to load, the join would find no columns to read, so an empty set
        ' is returned.
        If table.Columns.Count = 0 OrElse ds.Tables("Contact").Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.Contact)()
        End If

        ' The join table holds links for every instruction loaded so far, so the Where clause
        ' limits the result to this instruction. FirstOrDefault gives Nothing as the person when
        ' no entry in People matches Person_ID.
        Return From contactRow In ds.Tables("Contact").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) Join responseInstructionContactsRow In ds.Tables(JoinResponseInstructionContacts.tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) On contactRow("ID") Equals responseInstructionContactsRow("Contact_ID")
               Where Equals(responseInstructionContactsRow("ResponseInstruction_ID"), responseInstruction.ID)
               Select New Valvivio.Contact(contactRow, responseInstruction, CType(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).People.FirstOrDefault(Function(x) Equals(x.ID, contactRow("Person_ID"))))

    End Function


#End Region

#Region "Insert"
    ''' <summary>
    ''' The row belongs to the table's schema but is detached. Add or Save has to put it into the
    ''' table.
    ''' </summary>
    Public Shared Function Create(ByVal responseInstructionID As Guid, ByVal contactID As Guid) As DataRow
        Dim theRow As DataRow = ds.Tables(tableName).NewRow
        theRow("ResponseInstruction_ID") = responseInstructionID
        theRow("Contact_ID") = contactID

        Return theRow
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        ' Contains with a key array needs a primary key on both columns. A link that is already
        ' cached is ignored without any error.
        If Not ds.Tables(tableName).Rows.Contains(New Object() {row!ResponseInstruction_ID, row!Contact_ID}) Then
            AddRow(row, tableName)
        End If
    End Sub

#End Region

#Region "Update"

#End Region

#Region "Delete"
    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

#End Region

#Region "Save"
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Make sure we add the row to the table (Store procedure needs it)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            ' Make sure we add the row to the table (Store procedure needs it)
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        ' All rows go to Common.Save in one call, with the same adapter and transaction.
        Common.Save(rows, theAdapter, transaction)
    End Sub

#End Region

#Region "AcceptChanges"
    ''' <summary>
    ''' Call this only after a successful save, so that the rows' pending state matches the
    ''' database.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

#End Region

#Region "Find"
    Public Shared Function Find(ByVal responseInstructionID As Guid, ByVal contactID As Guid) As DataRow
        ' Returns Nothing when no cached row has this key pair.
        Return ds.Tables(tableName).Rows.Find(New Object() {responseInstructionID, contactID})
    End Function

    Public Shared Function Find(ByVal responseInstructionID As Guid) As IEnumerable(Of DataRow)
        ' The query is deferred and, unlike the join above, does not skip rows marked deleted.
        Return From row As DataRow In ds.Tables(tableName).Rows Where CType(row("ResponseInstruction_ID"), Guid) = responseInstructionID
    End Function

#End Region

#End Region

End Class
End Namespace
