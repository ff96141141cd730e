' Caches one row of serialized preference data per principal in the shared dataset and writes that
' row back one column at a time. GetPreferences first calls Populate, which fills the shared table
' through a shared adapter. That adapter's select command, parameter and connection are reused
' under a lock. GetPreferences then returns the cached row or adds a new one. Each Save method
' takes that row and a transaction the caller owns, edits one column (or clears all three) on the
' row, and pushes only that row through a short-lived adapter built on the transaction's
' connection. Whether the row's changes are accepted afterwards depends on the row's state before
' the edit.
Imports System.Data.Common

Namespace DAL
Friend Class ValvivioPrincipalPreferences

    ''' <summary>
    ''' Shared fields initialize in textual order, so this must stay above the table field; the
    ''' table field's initializer reads it, and moving it below would pass Nothing.
    ''' </summary>
    Private Shared tableName As String = "ValvivioPrincipalPreferences"

#Region " Adapters "

    ''' <summary>
    ''' Its select command, with its own connection and single parameter, is reused by every
    ''' Populate call, which is why Populate and GetPreferences lock on that command object.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePrincipalPreferencesDataAdapter()

#End Region
#Region " Tables "

    ''' <summary>
    ''' A column count of zero means the schema could not be read; Populate retries FillSchema in
    ''' that case, and GetPreferences checks it again before touching the rows.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region
#Region " Adapters initialization "

    ''' <summary>
    ''' The select filters on one principal, so each Fill through this adapter reads only that
    ''' principal's rows into the shared table.
    ''' </summary>
    Private Shared Function CreatePrincipalPreferencesDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' SELECT
        selectCommand.CommandText = "SELECT * FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        ' INSERT
        insertCommand.CommandText = "InsertValvivioPrincipalPreferences"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@PreferencesXML", Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", Enums.DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        ' UPDATE
        updateCommand.CommandText = "UpdateValvivioPrincipalPreferences"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@PreferencesXML", Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", Enums.DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update finds the database row by the ID as it was when loaded (Original version),
        ' while the two data columns send their current values.
        updateCommand.Parameters.Add(CreateParameter("@Original_ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
        da.UpdateCommand = updateCommand

        ' DELETE
        deleteCommand.CommandText = "DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        ' Delete binds the Original ID because a Deleted row no longer exposes a Current version.
        deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand


        Return da
    End Function

#End Region
#Region " Populate "

    ''' <summary>
    ''' Loads the principal's row into the shared dataset. It does nothing when the database is
    ''' marked unreachable or the schema still cannot be read, and the cache keeps what it held
    ''' before. Returns False when the schema or the row could not be read, and True when the row
    ''' was read or the database is marked unreachable.
    ''' </summary>
    Private Shared Function Populate(ByVal principalID As Guid) As Boolean
        ' Returning True here lets GetPreferences go on to the cached table instead of treating an
        ' offline database as an error.
        If Not DatabaseState.CanConnect Then Return True

        ' Exit Function leaves the return value at its default, False, so a schema that still
        ' cannot be read makes GetPreferences return Nothing.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Function

        ' The lock makes the parameter assignment, open, fill and close one unit; without it two
        ' callers could overwrite each other's principal ID or close the connection under a
        ' running Fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
            ' If the connection cannot be opened, Populate is never set and the call returns
            ' False.
            If OpenConnection(theAdapter.SelectCommand.Connection) Then
                ' A failed Fill is logged and Populate returns False, so callers can tell an empty
                ' result from an error.
                Try
                    theAdapter.Fill(ds, tableName)
                    Populate = True
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try
                ' Close runs after both a successful and a logged failed Fill, because the Catch
                ' does not rethrow.
                theAdapter.SelectCommand.Connection.Close()
            End If
        End SyncLock
    End Function

#End Region

    ''' <summary>
    ''' Returns the principal's cached row, or a new row added to the table when none exists; the
    ''' new row is not written to the database here. Returns Nothing when the table schema is
    ''' unavailable or the row could not be read. Because Populate can return early, the row may
    ''' come from an earlier load.
    ''' </summary>
    Public Shared Function GetPreferences(ByVal principalID As Guid) As DataRow
        ' The column check is repeated because Populate returns True without reading the schema
        ' when the database is marked unreachable.
        If Not Populate(principalID) OrElse table.Columns.Count = 0 Then Return Nothing

        ' Populate's lock is held, so no other caller fills the table, or adds a row for the same
        ' principal, between the lookup and the add.
        SyncLock theAdapter.SelectCommand
            ' The query is deferred; Equals(Object, Object) compares the boxed Guid in the row
            ' with principalID by value.
            Dim rows = ds.Tables(tableName).AsEnumerable.Where(Function(row) Equals(row("ValvivioPrincipal_ID"), principalID))

            ' Count and rows(0) each enumerate the query, both inside the lock; if several rows
            ' matched, the first in table order is returned.
            If rows.Count <> 0 Then Return rows(0)

            ' The new row is Added, so the first Save method called on it runs its adapter's
            ' insert command rather than the update.
            Return Create(principalID)
        End SyncLock
    End Function

    Private Shared Function Create(ByVal principalID As Guid) As DataRow
        Dim row As DataRow = CreateRow(tableName, "ValvivioPrincipal_ID", principalID)

        ' Adding the row gives it the Added state that the Save methods test when deciding whether
        ' to accept changes afterwards.
        ds.Tables(tableName).Rows.Add(row)

        Return row
    End Function

    ''' <summary>
    ''' The row is passed straight to DeleteRow; no adapter or transaction from this class takes
    ''' part.
    ''' </summary>
    Public Shared Sub Delete(ByVal rowACU As DataRow)
        DeleteRow(rowACU)
    End Sub

    ''' <summary>
    ''' Clears all three columns for the principal. They are cleared on the row first, so an
    ''' Unchanged or Modified row gets the update that sets the columns to null, an Added row
    ''' inserts the ID alone, and the row holds the nulls it saved. transaction must not be
    ''' Nothing, because its connection is read when the commands are built.
    ''' </summary>
    Public Shared Sub SaveEmptyPreferences(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Unlike the single-column saves, this is always True, so after the save the row ends
        ' Unchanged and any other edits that were pending on it are no longer pending.
        Dim acceptChangesDuringUpdate As Boolean = True
        ' The row is edited before Update because the adapter only sends rows that are Added,
        ' Modified or Deleted; an Unchanged row would be skipped.
        row("PreferencesXML") = DBNull.Value
        row("StatusLayoutXML") = DBNull.Value
        row("RememberedPreferencesXML") = DBNull.Value
        ' Every command uses the transaction's connection and, below, the transaction itself, so
        ' the write commits or rolls back with the caller's other work.
        Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET [PreferencesXML] = null, [StatusLayoutXML] = null, [RememberedPreferencesXML] = null " & _
        "WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)
            Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID]) VALUES (@ValvivioPrincipal_ID)", transaction.Connection, 90)
                Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

                    deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    deleteCommand.Transaction = transaction


                    ' The WHERE clause binds the Original ID, so it matches the stored row by the
                    ' key the row was loaded with.
                    updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    updateCommand.Transaction = transaction

                    insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    insertCommand.Transaction = transaction

                    ' Only update and insert commands are set, so the row's state picks which one
                    ' runs; the adapter and commands are disposed as soon as the save ends.
                    Using da As DbDataAdapter = GetNewDataAdapter()
                        da.UpdateCommand = updateCommand
                        da.InsertCommand = insertCommand
                        da.AcceptChangesDuringUpdate = acceptChangesDuringUpdate
                        ' Only this row is passed, so other pending rows in the shared table are
                        ' not written.
                        da.Update(New DataRow() {row})
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub SaveStatusLayout(ByVal row As DataRow, ByVal statusLayout As Byte(), ByVal transaction As DbTransaction)
        ' This is captured before the edit below. If the row had no pending changes, or is new and
        ' this save inserts it, it is accepted after the save and ends Unchanged. If it already had
        ' changes, they stay pending, so a Modified row is still Modified after this call.
        Dim acceptChangesDuringUpdate As Boolean = row.RowState = DataRowState.Unchanged OrElse row.RowState = DataRowState.Added

        ' Editing marks an Unchanged row Modified, which is what makes the adapter send it;
        ' assigning a column on a Deleted row throws.
        row("StatusLayoutXML") = statusLayout

        ' The UPDATE writes this single column, so other columns edited on a Modified row are not
        ' sent by this call.
        Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET StatusLayoutXML = @StatusLayoutXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

            Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [StatusLayoutXML]) VALUES (@ValvivioPrincipal_ID, @StatusLayoutXML)", transaction.Connection, 90)

                Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

                    deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    deleteCommand.Transaction = transaction

                    updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    updateCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", Enums.DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    ' During Update the adapter refills mapped parameters from the row's Current
                    ' version, which after the edit above holds the same bytes.
                    updateCommand.Parameters("@StatusLayoutXML").Value = statusLayout
                    updateCommand.Transaction = transaction

                    insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    insertCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", Enums.DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    insertCommand.Parameters("@StatusLayoutXML").Value = statusLayout
                    insertCommand.Transaction = transaction

                    Using da As DbDataAdapter = GetNewDataAdapter()
                        da.UpdateCommand = updateCommand
                        da.InsertCommand = insertCommand
                        da.AcceptChangesDuringUpdate = acceptChangesDuringUpdate
                        ' With acceptChangesDuringUpdate False the row keeps its Original values,
                        ' including the old StatusLayoutXML, until a later save accepts it.
                        da.Update(New DataRow() {row})
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub SaveRememberedPreferences(ByVal row As DataRow, ByVal rememberedPreferences As Byte(), ByVal transaction As DbTransaction)
        ' This follows the same rule as SaveStatusLayout and must be read before the edit;
        ' afterwards an Unchanged row would already be Modified and would never be accepted.
        Dim acceptChangesDuringUpdate As Boolean = row.RowState = DataRowState.Unchanged OrElse row.RowState = DataRowState.Added

        row("RememberedPreferencesXML") = rememberedPreferences

        ' Only RememberedPreferencesXML is written; for a new row the insert sets the ID and this
        ' column and no others.
        Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET RememberedPreferencesXML = @RememberedPreferencesXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

            Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [RememberedPreferencesXML]) VALUES (@ValvivioPrincipal_ID, @RememberedPreferencesXML)", transaction.Connection, 90)

                Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

                    deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    deleteCommand.Transaction = transaction

                    updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    updateCommand.Parameters.Add(CreateParameter("@RememberedPreferencesXML", Enums.DbDataType.Image, 0, "RememberedPreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    updateCommand.Parameters("@RememberedPreferencesXML").Value = rememberedPreferences
                    updateCommand.Transaction = transaction

                    insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    insertCommand.Parameters.Add(CreateParameter("@RememberedPreferencesXML", Enums.DbDataType.Image, 0, "RememberedPreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    insertCommand.Parameters("@RememberedPreferencesXML").Value = rememberedPreferences
                    insertCommand.Transaction = transaction

                    Using da As DbDataAdapter = GetNewDataAdapter()
                        da.UpdateCommand = updateCommand
                        da.InsertCommand = insertCommand
                        da.AcceptChangesDuringUpdate = acceptChangesDuringUpdate
                        da.Update(New DataRow() {row})
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub SavePreferences(ByVal row As DataRow, ByVal preferences As Byte(), ByVal transaction As DbTransaction)
        ' Example: a row loaded and left untouched gives True and is Unchanged again after the
        ' save; a row whose StatusLayoutXML was edited but not saved gives False, so that edit and
        ' this one both stay pending.
        Dim acceptChangesDuringUpdate As Boolean = row.RowState = DataRowState.Unchanged OrElse row.RowState = DataRowState.Added

        row("PreferencesXML") = preferences

        ' The WHERE clause uses the Original ID, like the other saves, so it targets the row as
        ' loaded.
        Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET PreferencesXML = @PreferencesXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

            Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [PreferencesXML]) VALUES (@ValvivioPrincipal_ID, @PreferencesXML)", transaction.Connection, 90)

                Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection, 90)

                    deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    deleteCommand.Transaction = transaction

                    updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    updateCommand.Parameters.Add(CreateParameter("@PreferencesXML", Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    updateCommand.Parameters("@PreferencesXML").Value = preferences
                    updateCommand.Transaction = transaction

                    insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                    insertCommand.Parameters.Add(CreateParameter("@PreferencesXML", Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                    insertCommand.Parameters("@PreferencesXML").Value = preferences
                    insertCommand.Transaction = transaction

                    Using da As DbDataAdapter = GetNewDataAdapter()
                        da.UpdateCommand = updateCommand
                        da.InsertCommand = insertCommand
                        da.AcceptChangesDuringUpdate = acceptChangesDuringUpdate
                        ' A failed write throws out of Update and leaves the new value on the row;
                        ' undoing the database side is left to the caller's transaction.
                        da.Update(New DataRow() {row})
                    End Using
                End Using
            End Using
        End Using
    End Sub

End Class
End Namespace
