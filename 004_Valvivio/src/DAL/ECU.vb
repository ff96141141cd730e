Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class ECU
    Private Const tableName As String = "ECU"
    Private Shared table As DataTable
    ''' <summary>
    ''' The adapter is built once and shared. Its commands and parameter values are class-wide state
    ''' used by every caller of Populate, Delete and Save.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(ByVal panelID As Guid)
#Region "Initialize"
    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCommand, insertCommand, updateCommand, deleteCommand As DbCommand

        selectCommand = Common.GetNewCommand(90)
        insertCommand = Common.GetNewCommand(90)
        updateCommand = Common.GetNewCommand(90)
        deleteCommand = Common.GetNewCommand(90)

        'Create the SelectCommand
        selectCommand.CommandText = String.Format("SELECT {0}.* FROM {0} INNER JOIN Panel ON ECU.Panel_ID = Panel.ID WHERE Panel.Site_ID = @Site_ID AND ECU.Deleted = 0", tableName)
        selectCommand.Connection = Common.GetNewConnection
        selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        'Create the InsertCommand
        insertCommand.CommandText = "InsertECU"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@FloorSelectionTime", DbDataType.Int, 4, "FloorSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@TelephoneSelectionTime", DbDataType.Int, 4, "TelephoneSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SubType", DbDataType.Int, 4, "SubType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Kiosk", DbDataType.Int, 4, "Kiosk", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Floor_Number", DbDataType.Int, 4, "Floor_Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        'Create the UpdateCommand
        updateCommand.CommandText = "UpdateECU"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@FloorSelectionTime", DbDataType.Int, 4, "FloorSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@TelephoneSelectionTime", DbDataType.Int, 4, "TelephoneSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SubType", DbDataType.Int, 4, "SubType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Kiosk", DbDataType.Int, 4, "Kiosk", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Floor_Number", DbDataType.Int, 4, "Floor_Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Original values let UpdateECU match the row as it was loaded, even if its panel ID was
        ' changed locally.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        'Create the DeleteCommand
        deleteCommand.CommandText = "sp_deleteECU"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 300
        deleteCommand.Parameters.Add(Common.CreateParameter("@panelID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column. Delete sets its value on the shared command before
        ' each delete runs.
        deleteCommand.Parameters.Add(Common.CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function
#End Region

#Region "PubSub"
    ''' <summary>
    ''' Reloads this site's panels from the database and reconciles the local rows with them. With
    ''' keepChanges, local edits survive. modifiedIDs lists the panels edited locally.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
#Region "Database Query"
        If Not DbExtensions.DatabaseState.CanConnect Then Return
        ' No columns means the schema has not been loaded yet, and there is nothing to clone or
        ' merge into.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then Exit Sub
        End If

        'Get the list of Site IDs that were modified and not marked as deleted in the database.
        Dim newTable As DataTable = Common.ds.Tables(tableName).Clone
        ' The select command and its @Site_ID value are shared by every caller, so setting the
        ' value, opening and filling must happen under one lock.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Once CanConnect is False, every method here returns at its first check without
                ' querying.
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
#End Region

#Region "Find Changes"
        ' This is a deferred query over the live table, so it is re-run at each use. After the
        ' loop at 142 removes rows, GetMaxRowVersion and FirstOrDefault see only the rows that
        ' remain. The join uses original Panel_ID and ID values where a row has them, so a row
        ' whose key was edited locally still matches its site.
        Dim tableChanges As IEnumerable(Of DataRow) = From row In Common.ds.Tables(tableName) _
                                                      Join panelRow In Common.ds.Tables("Panel") On row("Panel_ID", If(row.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)) Equals panelRow("ID", If(panelRow.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)) _
                                                      Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(panelRow("Site_ID"), siteID) _
                                                      Select row

#Region "Deleted IDs"
        ' Modified panels missing from the site query raise ModifiedRowDeletedEvent and are
        ' fetched again by ID, so local edits to them are not lost.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim deletedIDs As New System.Text.StringBuilder 'Stores the deleted imported modified IDs.

            'Build the string to query the database for the modified IDs that were deleted.
            For Each id As Guid In modifiedIDs
                If newTable.Rows.Find(id) Is Nothing Then
                    deletedIDs.Append(String.Format("'{0}',", id.ToString)) 'In addition to deleting modified IDs that no longer exist, build the string to query the database for the update rows.
                    RaiseEvent ModifiedRowDeletedEvent(id)
                End If
            Next

            'Get all the updated location IDs.
            If deletedIDs.Length > 0 Then
                ' This drops the trailing comma, turning "'a','b'," into "'a','b'".
                deletedIDs.Remove(deletedIDs.Length - 1, 1)
                Using dbConnection As DbConnection = Common.GetNewConnection()
                    ' Unlike the site query, this one has no Deleted filter, so modified panels
                    ' flagged Deleted in the database come back and can be merged and marked
                    ' active below.
                    Using theAdapter As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM ECU WHERE Panel_ID IN ({0})", deletedIDs.ToString), dbConnection, 90)
                        Try
                            dbConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        theAdapter.Fill(newTable)
                    End Using
                End Using
            End If
        End If
#End Region

#Region "Merge Changes"
        Dim ecuRow As DataRow
        ' ToArray takes a snapshot because rows removed inside the loop belong to the query being
        ' enumerated.
        SyncLock Common.ds.Tables(tableName)
        For Each db As DataRow In tableChanges.ToArray
            'If this row was not updated in the database or modified and not saved and the row is not in the modified id list then delete it.
            If newTable.Rows.Find(db("Panel_ID")) Is Nothing AndAlso db.RowState <> DataRowState.Added Then
                RaiseEvent RowDeletedEvent(db("Panel_ID"), New EventArgs)
                ' Rows.Remove drops the row outright instead of marking it Deleted, so a later
                ' Save sends no delete for it.
                Common.ds.Tables(tableName).Rows.Remove(db)
            End If
        Next
        End SyncLock
        ' Only database rows newer than the newest remaining local row are merged. For example,
        ' with a local maximum of 500, a database row at 501 is merged and one at 500 is skipped.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(tableChanges)

        'Get the updated rows from the database.
        Dim mergeRows As New List(Of DataRow)(From r In newTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        'Allocate memory for two tables. 
        'First for the updated and new rows, second for the rows that are unchanged in the data set.
        Dim updatedTable As DataTable = Common.ds.Tables(tableName).Clone
        Dim unchangedTable As DataTable = Common.ds.Tables(tableName).Clone

        ' This iterates over a copy because mergeRows.Remove is called inside the loop.
        For Each newRow As DataRow In mergeRows.ToArray
            'Get the current row from the set of changes in the data set.
            Dim panelID As Object = newRow("Panel_ID")
            ecuRow = tableChanges.FirstOrDefault(Function(x) Object.Equals(x("Panel_ID"), panelID))

            If ecuRow Is Nothing Then
                RaiseEvent RowAddedEvent(newRow, New EventArgs)
                updatedTable.ImportRow(newRow)
                mergeRows.Remove(newRow)
            ElseIf keepChanges AndAlso ecuRow.RowState = DataRowState.Unchanged Then
                'This row is unchanged in the screen so merge the changes from the database into the dataset.
                unchangedTable.ImportRow(newRow)
            Else
                'Write the change into the data set.
                updatedTable.ImportRow(newRow)
            End If
        Next

        ' Unchanged rows are merged first with preserveChanges False, so the database values
        ' overwrite them. Updated rows are merged with keepChanges, so when it is True a locally
        ' edited row keeps its current values and only its original values are refreshed from the
        ' database.
        SyncLock Common.ds.Tables(tableName)
            'If there are unchanged rows to add then add them first.
            If unchangedTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(unchangedTable, False, MissingSchemaAction.Ignore)
            'If there are updates then add them next.
            If updatedTable.Rows.Count > 0 Then Common.ds.Tables(tableName).Merge(updatedTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
#End Region

#Region "Mark As Active"
        ' Setting Deleted to False on an Unchanged row makes it Modified, so the next Save writes
        ' the panel back as active.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'Get all the modified panel rows.
            For Each modifiedRow As DataRow In From r In Common.ds.Tables(tableName).Rows Where DirectCast(r, DataRow).RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(r("Panel_ID")) And r("Deleted") = True)
                'Mark the panel as active.
                modifiedRow("Deleted") = False
            Next
        End If
#End Region
#End Region
    End Sub

    ''' <summary>
    ''' This is the same reconciliation as Populate, limited to one bank. Its select has no Deleted
    ''' filter, so rows flagged Deleted in the database stay local.
    ''' </summary>
    Public Shared Sub RefreshBankPanels(ByVal bankID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
#Region "Database Query"
        If Not DbExtensions.DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then Exit Sub
        End If

        'Get the ECU panel rows of the bank.
        Dim ecus As IEnumerable(Of DataRow) = From p In Common.ds.Tables(tableName) _
                                              Where p.RowState <> DataRowState.Deleted AndAlso Object.Equals(p("Bank_ID"), bankID) _
                                              Select p

        ' ecus is deferred and reads the live table, so the steps after this call see any rows
        ' added or removed by it.
        Panel.RefreshBankPanels(bankID, ecus, keepChanges, modifiedIDs)

        'Allocate memory for the database table changes.
        Dim newTable As DataTable = Common.ds.Tables(tableName).Clone
        Using conn As DbConnection = Common.GetNewConnection
            Using command As DbCommand = Common.GetNewCommand("SELECT * FROM ECU WHERE Bank_ID = @Bank_ID", conn, 90)
                command.Parameters.Add(Common.CreateParameterWithValue("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", bankID))
                Using theAdapter As DbDataAdapter = Common.GetNewDataAdapter(command, 90)
                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    theAdapter.Fill(newTable)
                End Using
            End Using
        End Using
#End Region

#Region "Find Changes"
#Region "Deleted IDs"
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim deletedIDs As New System.Text.StringBuilder 'Stores the deleted imported modified IDs.

            'Build the string to query the database for the modified IDs that were deleted.
            For Each id As Guid In modifiedIDs
                If newTable.Rows.Find(id) Is Nothing Then
                    deletedIDs.Append(String.Format("'{0}',", id.ToString)) 'In addition to deleting modified IDs that no longer exist, build the string to query the database for the update rows.
                    RaiseEvent ModifiedRowDeletedEvent(id)
                End If
            Next

            'Get all the updated location IDs.
            If deletedIDs.Length > 0 Then
                deletedIDs.Remove(deletedIDs.Length - 1, 1)
                Using dbConnection As DbConnection = Common.GetNewConnection()
                    Dim query As String = String.Format("SELECT * FROM ECU WHERE Bank_ID = '{0}' AND Panel_ID IN ({1})", bankID, deletedIDs.ToString)
                    Using theAdapter As DbDataAdapter = Common.GetNewDataAdapter(query, dbConnection, 90)
                        Try
                            dbConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        theAdapter.Fill(newTable)
                    End Using
                End Using
            End If
        End If
#End Region

#Region "Merge Changes"
        SyncLock Common.ds.Tables(tableName)
        For Each db As DataRow In ecus.ToArray
            'If this row was not updated in the database or modified and not saved and the row is not in the modified id list then delete it.
            If newTable.Rows.Find(db("Panel_ID")) Is Nothing Then
                RaiseEvent RowDeletedEvent(db("Panel_ID"), New EventArgs)
                Common.ds.Tables(tableName).Rows.Remove(db)
            End If
        Next
        End SyncLock
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(ecus)

        'Get the coresponding row from the valvivio data set for every row from the database.
        Dim mergeRows As New List(Of DataRow)(From r In newTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) <> 0)
        ' Rows for panels that are unchanged locally move to merge and are merged with
        ' preserveChanges False. Everything else, including new panels, stays in mergeRows and is
        ' merged with keepChanges.
        Dim merge As New List(Of DataRow)
        For Each row As DataRow In mergeRows.ToArray
            Dim panelID As Guid = row("Panel_ID")
            Dim updateRow As DataRow = ecus.FirstOrDefault(Function(x) Object.Equals(x("Panel_ID"), panelID))
            'If this is a new row then add it to the dataset.
            If updateRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, New EventArgs)

                'If there are no changes to this panel then merge the change in.
            ElseIf keepChanges AndAlso updateRow.RowState = DataRowState.Unchanged Then
                merge.Add(row)
                mergeRows.Remove(row)
            End If
        Next

        SyncLock Common.ds.Tables(tableName)
            If merge.Count > 0 Then
                Common.ds.Merge(merge.ToArray, False, MissingSchemaAction.Ignore)
            End If

            If mergeRows.Count > 0 Then
                Common.ds.Merge(mergeRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock
#End Region

#Region "Mark As Active"
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            'Get all the modified panel rows.
            For Each row As DataRow In From r In Common.ds.Tables(tableName).Rows Where DirectCast(r, DataRow).RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(r("Panel_ID")) And r("Deleted") = True)
                'Mark the panel as active.
                row("Deleted") = False
            Next
        End If
#End Region
#End Region
    End Sub

    ''' <summary>
    ''' Replaces one local row with the database copy using preserveChanges False, so local edits to
    ''' it are overwritten. There is no Deleted filter, so a row flagged Deleted still comes back.
    ''' </summary>
    Public Shared Sub RefreshPanel(ByVal panelID As Guid)
        If Not DbExtensions.DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then Exit Sub
        End If

        Dim newTable As DataTable = Common.ds.Tables(tableName).Clone
        Using dbConnection As DbConnection = Common.GetNewConnection()
            Try
                dbConnection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using dbCommand As DbCommand = Common.GetNewCommand("SELECT * FROM ECU WHERE Panel_ID = @ID", dbConnection, 90)
                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", panelID))
                Using theAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, 90)
                    theAdapter.Fill(newTable)
                End Using
            End Using
        End Using

        Dim valvivioRow As DataRow = Common.ds.Tables(tableName).Rows.Find(panelID)
        Dim databaseRow As DataRow = newTable.Rows.Find(panelID)

        If databaseRow Is Nothing Then
            RaiseEvent RowDeletedEvent(panelID, New EventArgs)
            SyncLock Common.ds.Tables(tableName)
                Common.ds.Tables(tableName).Rows.Remove(valvivioRow)
            End SyncLock
        Else
            SyncLock Common.ds.Tables(tableName)
                Common.ds.Merge(New DataRow() {databaseRow}, False, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub
#End Region

#Region "Select"
    ''' <summary>
    ''' Reloads the whole site before filtering to the bank, so each call queries the database while
    ''' CanConnect is True.
    ''' </summary>
    Public Shared Function GetECUs(ByVal bank As Global.Valvivio.Bank) As IEnumerable(Of Global.Valvivio.ECU)
        Populate(bank.Parent.ID)
        Return From e In Common.ds.Tables(tableName) Where CType(e("Bank_ID"), Guid) = bank.ID Select New Global.Valvivio.ECU(e, bank.Parent)
    End Function

    Public Shared Function GetECURow(ByVal panel As Global.Valvivio.Panel) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(panel.ID)
    End Function

    ''' <summary>
    ''' The new row is keyed by panelID and is not in the table until Add is called.
    ''' </summary>
    Public Shared Function Create(ByVal panelID As Guid) As DataRow
        Return Common.CreateRow(tableName, "Panel_ID", panelID, "Deleted", False)
    End Function
#End Region

#Region "Add/Delete"
    Public Shared Sub Add(ByVal row As System.Data.DataRow)
        Common.AddRow(row, tableName, True)
    End Sub

    Public Shared Sub Delete(ByVal row As System.Data.DataRow)
        ' The thread principal must be a ValvivioPrincipal or the cast throws
        ' InvalidCastException. The value stays on the shared command until the next Delete
        ' changes it.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        Common.DeleteRow(row)
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Uses the shared adapter's commands inside the caller's transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As System.Data.DataRow(), ByVal transaction As System.Data.Common.DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub
#End Region

#Region "AcceptChanges"
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub
#End Region

#Region "Find"
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(ID)
    End Function
#End Region

#Region "GetMaxRowVersion"
    Public Shared Function GetMaxRowVersion(ByVal bankID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Bank_ID", bankID)
    End Function
#End Region

#Region "Has KONE Panel"
    Public Shared Function HasKONEPanel() As Boolean
        If DbExtensions.DatabaseState.CanConnect Then
            Using dbConnection As DbConnection = Common.GetNewConnection
                Using dbCommand As DbCommand = Common.GetNewCommand("SELECT TOP 1 * FROM Panel WHERE Type = @KONEType AND Deleted = 0", dbConnection, 90)
                    dbCommand.Parameters.Add(Common.CreateParameterWithValue("@KONEType", DbDataType.Int, 4, PanelType.CA150EVKX))
                    Try
                        dbCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using dataReader As System.Data.Common.DbDataReader = dbCommand.ExecuteReader
                        ' TOP 1 limits the read to one row, so HasRows tells whether at least one
                        ' matching panel exists.
                        Return dataReader.HasRows
                    End Using
                End Using
            End Using
        Else
            Return False
        End If
    End Function
#End Region
End Class
End Namespace
