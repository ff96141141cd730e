' Keeps the ViewFilter rows of the shared dataset ds in step with the database, one
' transaction-settings ID at a time, and saves, deletes and finds those rows. A single shared data
' adapter, built when the class is first used, does the database work. It selects filters through
' the TransactionSettingsViewFilters join table, inserts and updates through stored procedures,
' and deletes by ID and row version. Populate compares a fresh database fill with the local rows,
' removes the rows that have gone and merges in the newer ones, raising shared events as it goes.
' The class also listens for deleted join rows and drops the matching filters.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports Valvivio.Enums

Namespace DAL

Friend Class ViewFilter

    Private Shared tableName As String = "ViewFilter"
    ''' <summary>
    ''' Built by the shared constructor; Populate calls FillSchema again if it still has no columns.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared by every caller, which is why Populate locks on its select command while it sets the
    ''' parameter and uses the connection.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()

        table = CreateTableAndFillSchema(tableName)

        ' Subscribes once per application domain, so removing a join row locally also removes the
        ' linked filter rows from ds.
        AddHandler JoinTransactionSettingsViewFilters.RowDeletedEvent, AddressOf ViewFilterJoinRowDeletedHandler
    End Sub

#Region "Events"

    ''' <summary>
    ''' Raised by Populate for a database row that is newer than any local row and is not yet linked
    ''' locally to this settings ID.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal transactionSettingsID As Guid)
    ''' <summary>
    ''' Raised just before the row is removed from ds, both by Populate and by the join-row handler.
    ''' </summary>
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal transactionSettingsID As Guid)
    ''' <summary>
    ''' Carries a new detached copy of a locally modified row whose record no longer exists in the
    ''' database.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

#End Region

#Region "Create DataAdapter"

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        'Select 
        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        ' Returns only the filters linked to the given settings ID; Populate sets the parameter
        ' value before each fill.
        selectCommand.CommandText = ("SELECT ViewFilter.* " & _
            "FROM   ViewFilter " & _
            "       INNER JOIN TransactionSettingsViewFilters ON ViewFilter.ID = TransactionSettingsViewFilters.ViewFilter_ID " & _
            "WHERE  TransactionSettingsViewFilters.TransactionSettings_ID = @TransactionSettings_ID")
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", _
            DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.SelectCommand = selectCommand

        'Insert
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        insertCommand.CommandText = "InsertViewFilter"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", _
            DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Priority_ID", DbDataType.UniqueIdentifier, 16, "Priority_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Sound_ID", DbDataType.UniqueIdentifier, 16, "Sound_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TextColor", DbDataType.NVarChar, 50, "TextColor", _
            DataRowVersion.Current, True, ParameterDirection.Input))

        adapter.InsertCommand = insertCommand

        'Update
        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        updateCommand.CommandText = "UpdateviewFilter"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@Priority_ID", DbDataType.UniqueIdentifier, 16, "Priority_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Sound_ID", DbDataType.UniqueIdentifier, 16, "Sound_ID", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TextColor", DbDataType.NVarChar, 50, "TextColor", _
            DataRowVersion.Current, True, ParameterDirection.Input))
        ' The update sends the original ID and RowVersion alongside the current values, so the
        ' procedure receives the row as it was loaded.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", _
            DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", _
            DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateCommand

        'Delete
        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' Both the original ID and the original RowVersion must match, so a row changed in the
        ' database since it was loaded is not deleted.
        deleteCommand.CommandText = "DELETE FROM ViewFilter WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", _
            DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", _
            DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

#End Region

#Region "Populate"

    ''' <summary>
    ''' With keepChanges, local edits survive the merge, and rows listed in modifiedIDs are reported
    ''' through ModifiedRowDeletedEvent if the database has dropped them.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' After a failed open, CanConnect is set to False, so later calls return here without
        ' touching the database.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If

        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            Exit Sub
        End If

        ' Fills a schema-only clone first, so the database state can be compared with the local
        ' rows before ds changes.
        Dim source = ds.Tables(tableName).Clone()

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(source)
            Finally
                ' Closes the connection even when Fill throws; the exception still reaches the
                ' caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Both sides of the join use their Original versions, so rows match as they were loaded.
        ' The query is deferred, so each later use re-runs it against ds as it stands at that
        ' moment.
        Dim rowsAfterPopulate = _
            (From row In ds.Tables(tableName) _
            Join tsRow In ds.Tables("TransactionSettingsViewFilters")
            On row("ID", DataRowVersion.Original) Equals tsRow("ViewFilter_ID", DataRowVersion.Original)
            Where Equals(tsRow("TransactionSettings_ID", DataRowVersion.Original), transactionSettingsID) AndAlso row.RowState <> DataRowState.Deleted _
            Select row)

        If keepChanges Then
            If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim deleted = From row In rowsAfterPopulate
                              Where modifiedIDs.Contains(row("ID"))

                ' The local row is not removed here; it goes on to the removal loop below.
                For Each deletedRow As DataRow In deleted.ToArray()
                    If source.Rows.Find(deletedRow("ID")) Is Nothing Then
                        Dim addedRow As DataRow = ds.Tables(tableName).NewRow()
                        For Each column As DataColumn In ds.Tables(tableName).Columns
                            addedRow(column) = deletedRow(column)
                        Next

                        RaiseEvent ModifiedRowDeletedEvent(addedRow)

                    End If
                Next
            End If
        End If

        ' Removes each local row that is missing from the fill and was not added locally.
        ' Rows.Remove takes the row out rather than marking it Deleted, so a later Save sends no
        ' DELETE for it.
        For Each deletedRow As DataRow In rowsAfterPopulate.ToArray()
            If source.Rows.Find(deletedRow("ID")) Is Nothing And Not (deletedRow.RowState = DataRowState.Added) Then
                RaiseEvent RowDeletedEvent(deletedRow("ID"), transactionSettingsID)
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(deletedRow)
                End SyncLock
            End If
        Next

        ' Because the query is deferred, the maximum is taken over the rows left after removal.
        ' For example, local versions 100 and 120 against database versions 120 and 130 give 120,
        ' so only the row at 130 counts as added.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsAfterPopulate)

        Dim addedRows As New List(Of DataRow)(From r In source Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        Dim rowsThatExist As New List(Of DataRow)

        ' Iterates over a copy because addedRows can shrink inside the loop.
        For Each addedRow In addedRows.ToArray()
            Dim rowID As Guid = addedRow("ID")

            Dim rowAfterPopulate As DataRow = rowsAfterPopulate.FirstOrDefault(Function(x) Equals(x("ID"), rowID))

            If rowAfterPopulate Is Nothing Then
                RaiseEvent RowAddedEvent(addedRow, transactionSettingsID)
            Else
                ' Only with keepChanges, an unchanged local row moves to rowsThatExist so that
                ' database values overwrite it. Modified rows, and every row when keepChanges is
                ' False, stay in addedRows.
                If keepChanges AndAlso rowAfterPopulate.RowState = DataRowState.Unchanged Then
                    rowsThatExist.Add(addedRow)
                    addedRows.Remove(addedRow)
                End If
            End If

        Next

        SyncLock ds.Tables(tableName)

            If rowsThatExist.Count > 0 Then
                ' preserveChanges is False, so the fetched values replace the unchanged local
                ' rows.
                ds.Merge(rowsThatExist.ToArray(), False, MissingSchemaAction.Ignore)
            End If

            If addedRows.Count > 0 Then
                ' preserveChanges follows keepChanges, so local edits win over the database values
                ' only when keepChanges is True.
                ds.Merge(addedRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock
    End Sub

#End Region

#Region "Add / Delete Row"

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' Removes the filters whose only principal is the given one, deleting principal links, then
    ''' join rows, then the filters. Returns the number of ViewFilter rows deleted, or 0 if none
    ''' qualified. It runs on the caller's connection as given.
    ''' </summary>
    Public Shared Function Delete(ByVal connection As DbConnection, ByVal valvivioPrincipalID As Guid) As Integer

        Dim viewFilterIDs As New StringBuilder()

        Using deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
            deleteCommand.CommandText = ("SELECT ViewFilter_ID, Count(*) AS ViewFiltersNo " & _
                                         "FROM ViewFilterPrincipals " & _
                                         "WHERE ViewFilter_ID IN (SELECT ViewFilter_ID " & _
                                                                 "FROM ViewFilterPrincipals  " & _
                                                                 "WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID) " & _
                                         "GROUP BY ViewFilter_ID")
            deleteCommand.Connection = connection

            deleteCommand.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, valvivioPrincipalID))

            Using reader As DbDataReader = deleteCommand.ExecuteReader()
                If reader.HasRows Then

                    While reader.Read()
                        ' A count of 1 means the given principal is the only principal linked to
                        ' this filter.
                        If reader("ViewFiltersNo") = 1 Then
                            ' The names are numbered from the current parameter count, and
                            ' @ValvivioPrincipal_ID already holds index 0. So two filters produce
                            ' "@ViewFilter_ID1,@ViewFilter_ID2," with unique names.
                            Dim parameterName As String = String.Format("@ViewFilter_ID{0}", deleteCommand.Parameters.Count)
                            viewFilterIDs.Append(String.Format("{0},", parameterName))
                            deleteCommand.Parameters.Add(CreateParameterWithValue(parameterName, DbDataType.UniqueIdentifier, 16, reader("ViewFilter_ID")))
                        End If
                    End While

                End If

            End Using

            If viewFilterIDs.Length > 0 Then

                ' Drops the trailing comma before the list goes inside IN (...).
                viewFilterIDs.Remove(viewFilterIDs.Length - 1, 1)
                ' Reuses the same command and its parameters; the principal parameter stays
                ' attached but is not referenced by the DELETE statements.
                deleteCommand.CommandText = String.Format("DELETE FROM ViewFilterPrincipals WHERE ViewFilter_ID IN ({0})", viewFilterIDs.ToString())
                deleteCommand.ExecuteNonQuery()

                ' Link rows are deleted before the filters themselves, so no ViewFilter row is
                ' removed while rows in these two tables still refer to it.
                deleteCommand.CommandText = String.Format("DELETE FROM TransactionSettingsViewFilters WHERE ViewFilter_ID IN ({0})", viewFilterIDs.ToString())
                deleteCommand.ExecuteNonQuery()

                deleteCommand.CommandText = String.Format("DELETE FROM ViewFilter WHERE ID IN ({0})", viewFilterIDs.ToString())
                Return deleteCommand.ExecuteNonQuery()
            End If

        End Using
        Return 0
    End Function

#End Region

#Region "Save"

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        ' A detached row with no Original version has never been in a table, so it is added to ds
        ' as Added before saving. A detached row that does have one is passed on unchanged.
        If row.RowState = DataRowState.Detached Then
            If Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        ' Applies the same detached-row rule to each row before the whole array is saved in one
        ' call.
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached Then
                If Not row.HasVersion(DataRowVersion.Original) Then
                    ds.Tables(tableName).Rows.Add(row)
                End If
            End If
        Next
        Common.Save(rows, theAdapter, transaction)

    End Sub

#End Region

#Region "Accept changes"

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

#End Region

#Region "Find"

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Looks up by primary key and returns Nothing when no row has that ID.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

#End Region

#Region "GetMaxRowVersion"

    Public Shared Function GetMaxRowVersion(ByVal transactionsettingsID As Guid) As Long

        ' Same join as in Populate, but rows marked Deleted are not filtered out here.
        Return Common.GetMaxRowVersion(From row In ds.Tables(tableName) _
                    Join tsRow In ds.Tables("TransactionSettingsViewFilters")
                    On row("ID", DataRowVersion.Original) Equals tsRow("ViewFilter_ID", DataRowVersion.Original)
                    Where Equals(tsRow("TransactionSettings_ID", DataRowVersion.Original), transactionsettingsID) _
                    Select row)

    End Function

#End Region

#Region "JoinRowDeletedHandler"

    ''' <summary>
    ''' Matches on filter ID alone, so every local row with that ID is reported and removed,
    ''' whatever other settings link to it.
    ''' </summary>
    Friend Shared Sub ViewFilterJoinRowDeletedHandler(ByVal transactionSettingsID As Guid, ByVal viewFilterID As Guid)

        Dim rows = From row In ds.Tables(tableName) _
                    Where Equals(row("ID"), viewFilterID) _
                    Select row

        For Each removedRow As DataRow In rows.ToArray()
            RaiseEvent RowDeletedEvent(removedRow("ID"), transactionSettingsID)
            ds.Tables(tableName).Rows.Remove(removedRow)
        Next

    End Sub

#End Region

End Class

End Namespace
