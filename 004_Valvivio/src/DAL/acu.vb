Option Explicit On

Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Data
Imports Valvivio.DAL.DbExtensions

Namespace DAL
    ''' <summary>
    ''' Shared data access for the ACU table: one adapter and one schema table per process. Rows are
    ''' found by Panel_ID, so each panel has at most one ACU row.
    ''' </summary>
    Friend Class ACU

        ''' <summary>
        ''' Raised with a detached row built by NewRow and never added to any table.
        ''' </summary>
        Public Shared Event ACURemovedFromDatabase(ByVal row As DataRow)

        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "ACU"
        Private Shared table As DataTable

        Shared Sub New()
            theAdapter = CreateACUDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateACUDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = Common.GetNewDataAdapter

            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            ' Site_ID is not an ACU column, so rows are filtered through Panel. The parameter
            ' value is set by hand before each fill.
            selectCommand.CommandText = "SELECT ACU.* FROM ACU INNER JOIN Panel ON ACU.Panel_ID = Panel.ID WHERE Panel.Site_ID = @Site_ID"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = selectCommand

            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            insertCommand.CommandText = "InsertACU"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@PowerFailureOutput_ID", DbDataType.UniqueIdentifier, 16, "PowerFailureOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@InvalidCredentialOutput_ID", DbDataType.UniqueIdentifier, 16, "InvalidCredentialOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@KeypadDuressOutput_ID", DbDataType.UniqueIdentifier, 16, "KeypadDuressOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@TamperOutput_ID", DbDataType.UniqueIdentifier, 16, "TamperOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@PowerFailureDelay", DbDataType.Int, 4, "PowerFailureDelay", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorHeldOpen", DbDataType.Bit, 1, "GlobalIODoorHeldOpen", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorAlarmTripped", DbDataType.Bit, 1, "GlobalIODoorAlarmTripped", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = insertCommand

            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            updateCommand.CommandText = "UpdateACU"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@PowerFailureOutput_ID", DbDataType.UniqueIdentifier, 16, "PowerFailureOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@InvalidCredentialOutput_ID", DbDataType.UniqueIdentifier, 16, "InvalidCredentialOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@KeypadDuressOutput_ID", DbDataType.UniqueIdentifier, 16, "KeypadDuressOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@TamperOutput_ID", DbDataType.UniqueIdentifier, 16, "TamperOutput_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@PowerFailureDelay", DbDataType.Int, 4, "PowerFailureDelay", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorHeldOpen", DbDataType.Bit, 1, "GlobalIODoorHeldOpen", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorAlarmTripped", DbDataType.Bit, 1, "GlobalIODoorAlarmTripped", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Original values, not current ones, identify the row the procedure updates. A changed
            ' Panel_ID is therefore still matched to the record as loaded.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)
            deleteCommand.CommandText = "sp_deleteACU"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' This 300 replaces the 90 passed above, for deletes only.
            deleteCommand.CommandTimeout = 300
            deleteCommand.Parameters.Add(Common.CreateParameter("@panelID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' This parameter has no source column; Delete fills its value before each delete.
            deleteCommand.Parameters.Add(Common.CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
            da.DeleteCommand = deleteCommand

            Return da

        End Function

        ''' <summary>
        ''' Returns Nothing when the panel has no ACU row.
        ''' </summary>
        Public Shared Function GetACURow(panel As Global.Valvivio.Panel) As DataRow
            Return Common.ds.Tables(tableName).Rows.Find(panel.ID)
        End Function

        ''' <summary>
        ''' Reloads a site's ACU rows and drops local rows gone from the server, except Added ones.
        ''' With keepChanges and modifiedIDs, gone rows among the modified IDs are first reported
        ''' through ACURemovedFromDatabase.
        ''' </summary>
        Public Shared Sub Populate(siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            ' While the database is marked unreachable, nothing is loaded or changed.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

            ' The schema is filled once, on first use; if that fails, nothing is loaded.
            If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Exit Sub

            ' Clone copies the schema and primary key but no rows, so Find works on the lookup
            ' table.
            Dim lookupTable As DataTable = Common.ds.Tables(tableName).Clone

            Dim rowsToPreserve As IEnumerable(Of DataRow)

            ' Its important the selecting of records and the filling of the datatable is wrapped together in a lock statement
            ' because this is what stops two threads trying to access the data adapters connection at
            ' the same time, which results in an error with the connection being open, etc...
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' From here every Populate and RefreshPanel exits early until CanConnect is
                    ' set True again.
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(lookupTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The query is deferred, so it runs again at every ToArray, FirstOrDefault and
            ' GetMaxRowVersion below. Later steps therefore no longer see the rows removed at the
            ' step below. It joins on Original values where a row has them, so that rows whose
            ' Panel_ID or Site_ID were edited locally still count for the site they were loaded from.
            rowsToPreserve = From r In Common.ds.Tables(tableName)
                             Join panelRow In Common.ds.Tables("Panel") On r("Panel_ID", If(r.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)) Equals panelRow("ID", If(panelRow.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current))
                             Where r.RowState <> DataRowState.Deleted AndAlso Equals(panelRow("Site_ID", If(panelRow.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)), siteID)
                             Select r


            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                For Each __row In rowsToPreserve.Where(Function(r) r.RowState <> DataRowState.Added AndAlso modifiedIDs.Contains(r("Panel_ID"))).ToArray

                    ' Have to check that the row isn't already in the lookup table - this is because the update may have come through to the 
                    ' client app after this lookup table has been filled which means that the row exists in both places already
                    If lookupTable.Rows.Find(__row("Panel_ID")) Is Nothing Then

                        ' Cannot use 'Merge' here as the column mapping has been screwed up otherwise, so have to copy the row in the column-mapping-safe way!
                        Dim newacuRow As DataRow = Common.ds.Tables(tableName).NewRow

                        For Each column In Common.ds.Tables(tableName).Columns
                            newacuRow(column) = __row(column)
                        Next

                        ' Handlers receive a detached copy, because the original row may be
                        ' removed in the loop below.
                        RaiseEvent ACURemovedFromDatabase(newacuRow)
                    End If

                Next
            End If

            ' ToArray is needed because Remove changes the table being enumerated. Added rows are
            ' kept because they are not on the server yet, so their absence from the lookup table
            ' is expected.
            For Each __row In rowsToPreserve.ToArray
                If lookupTable.Rows.Find(__row("Panel_ID")) Is Nothing And Not __row.RowState = DataRowState.Added Then
                    SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(__row)
                    End SyncLock
                End If
            Next

            Dim maxTimestamp As Long = Common.GetMaxRowVersion(rowsToPreserve)

            ' Only server rows newer than the newest local row are merged. For example, if the
            ' local maximum is 1000, server rows at 999 and 1005 give only 1005. An older server
            ' row that differs from its local copy is not picked up here.
            Dim rowsToMerge As List(Of DataRow) = New List(Of DataRow)(lookupTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxTimestamp) > 0))

            Dim rowsToAdd As DataTable = Common.ds.Tables(tableName).Clone
            Dim rowsToMergeDirectly As DataTable = Common.ds.Tables(tableName).Clone

            ' The loop walks a copy because rowsToMerge is changed inside it.
            For Each __row In rowsToMerge.ToArray
                Dim existingRow As DataRow = rowsToPreserve.FirstOrDefault(Function(r) Equals(r("Panel_ID"), __row("Panel_ID")))
                If existingRow Is Nothing Then
                    rowsToAdd.ImportRow(__row)
                    rowsToMerge.Remove(__row)

                ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                    rowsToMergeDirectly.ImportRow(__row)
                Else
                    ' Rows new to the local set, and rows edited locally, are merged with
                    ' preserveChanges equal to keepChanges. When it is True, local current values
                    ' survive and only the original values take the server's.
                    rowsToAdd.ImportRow(__row)
                End If
            Next

            ' The merges hold the same lock as RefreshPanel, so the two never write this table at
            ' once.
            SyncLock Common.ds.Tables(tableName)
                If rowsToMergeDirectly.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(rowsToMergeDirectly, False, MissingSchemaAction.Ignore)
                If rowsToAdd.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(rowsToAdd, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

        ''' <summary>
        ''' Reloads one panel's ACU row on its own connection, so the shared adapter lock is not
        ''' needed.
        ''' </summary>
        Public Shared Sub RefreshPanel(panelID As Guid, Optional ByVal keepChanges As Boolean = False)

            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

            If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Exit Sub

            Dim lookupTable As DataTable = Common.ds.Tables(tableName).Clone

            Using conn As DbConnection = Common.GetNewConnection()
                ' Only the table name is formatted into the SQL; the panel ID goes in as a
                ' parameter.
                Using adpt As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE Panel_ID = @Panel_ID", tableName), conn, 90)
                    adpt.SelectCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16))
                    adpt.SelectCommand.Parameters("@Panel_ID").Value = panelID
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    adpt.Fill(lookupTable)
                End Using
            End Using

            ' We want to preserve any modified and new entries in the dataset as these will have information entered about them by the user
            ' that will be saved when 'SaveChanges' is performed.
            ' We can skip deleted rows because if they were deleted in the dataspace then they wouldn't have been returned in this query and will
            ' therefore just be stripped out as the dataset is created.  Any deleted rows which failed to be deleted on the server will be therefore
            ' remain there if the save implodes.
            Dim rowsToPreserve As IEnumerable(Of DataRow) = From r In Common.ds.Tables(tableName)
                                                            Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Panel_ID"), panelID)

            ' Every local row for this panel that is missing on the server is reported, Added rows
            ' included. Unlike Populate, nothing is removed here.
            For Each __row In rowsToPreserve.ToArray
                If lookupTable.Rows.Find(__row("Panel_ID")) Is Nothing Then

                    ' Cannot use 'Merge' here as the column mapping has been screwed up otherwise, so have to copy the row in the column-mapping-safe way!
                    Dim newacuRow As DataRow = Common.ds.Tables(tableName).NewRow

                    For Each column In Common.ds.Tables(tableName).Columns
                        newacuRow(column) = __row(column)
                    Next

                    RaiseEvent ACURemovedFromDatabase(newacuRow)
                End If
            Next

            ' When reading the rows we want to preserve from 'ds' (the main DataSet) and look them up in the lookup table, we need to ensure
            ' we have the highest value RowVersion timestamp so we can easily determine which rows the lookup table has that need to be updated in 'ds'.
            ' First we will get the highest value RowVersion timestamp stored in the rowsToPreserve collection
            Dim maxTimestamp As Long = Common.GetMaxRowVersion(rowsToPreserve)

            ' Select all the rows which are in the lookup table and have a RowVersion **AFTER** the latest (max) timestamp from the rows we are preserving in ds.
            ' These are new results from the DB by definition because their timestamp is after the last one we know we have in our local data store.
            Dim rowsToMerge As List(Of DataRow) = New List(Of DataRow)(lookupTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxTimestamp) > 0))

            ' Merge this selection back into the dataset
            SyncLock Common.ds.Tables(tableName)
                Common.ds.Merge(rowsToMerge.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

        Public Shared Function Create(panelID As Guid) As DataRow
            Return Common.CreateRow(tableName, "Panel_ID", panelID)
        End Function

        Public Shared Sub Delete(row As DataRow)
            ' The current principal must be a ValvivioPrincipal, or CType throws. The value sits
            ' on the shared delete command, so it applies to the next delete the adapter runs.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            Common.DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Runs the shared adapter's commands inside the caller's transaction.
        ''' </summary>
        Public Overloads Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub
        Public Overloads Shared Sub Add(row As DataRow)
            Valvivio.DAL.Common.AddRow(row, tableName, False)
        End Sub
        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

    End Class
End Namespace
