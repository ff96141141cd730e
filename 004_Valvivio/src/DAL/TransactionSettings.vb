Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the TransactionSettings rows (the event settings of a site), kept in the
''' "TransactionSettings" table of ds. Populate loads one site at a time and raises the row events
''' the site's TransactionSettingsList follows.
''' </summary>
Friend Class TransactionSettings

    Private Shared tableName As String = "TransactionSettings"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Events"

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal siteID As Guid)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal siteID As Guid)
    ''' <summary>
    ''' Raised with a detached copy of a locally modified setting that the database no longer holds.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

#End Region

#Region "Create DataAdapter"

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT * FROM TransactionSettings WHERE Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        insertCommand.CommandText = "INSERT INTO TransactionSettings (ID, Site_ID, Name, Active) VALUES (@ID, @Site_ID, @Name, @Active)"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The original RowVersion makes a row changed elsewhere since loading affect no rows, which
        ' the adapter reports as a concurrency violation.
        updateCommand.CommandText = "UPDATE TransactionSettings SET Name = @Name, Active = @Active WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        deleteCommand.CommandText = "DELETE FROM TransactionSettings WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

#End Region

#Region "Populate"

    ''' <summary>
    ''' Reloads the settings of one site. Settings gone from the database leave the cache (a locally
    ''' modified one is first announced through ModifiedRowDeletedEvent when keepChanges is set),
    ''' new ones raise RowAddedEvent, and rows with a newer RowVersion are merged.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        Dim source As DataTable = ds.Tables(tableName).Clone()

        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(source)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deferred: every use below sees the cache as it is at that point.
        Dim cachedRows = From row As DataRow In ds.Tables(tableName)
                         Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), siteID)
                         Select row

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            For Each deletedRow As DataRow In (From row In cachedRows Where modifiedIDs.Contains(CType(row("ID"), Guid))).ToArray()
                If source.Rows.Find(deletedRow("ID")) Is Nothing Then
                    Dim copy As DataRow = ds.Tables(tableName).NewRow()
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        copy(column) = deletedRow(column)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(copy)
                End If
            Next
        End If

        For Each cachedRow As DataRow In cachedRows.ToArray()
            ' Rows added locally and not saved yet are not in the database and stay.
            If cachedRow.RowState <> DataRowState.Added AndAlso source.Rows.Find(cachedRow("ID")) Is Nothing Then
                RaiseEvent RowDeletedEvent(CType(cachedRow("ID"), Guid), siteID)
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(cachedRow)
                End SyncLock
            End If
        Next

        Dim maxRowVersion As Long = Common.GetMaxRowVersion(cachedRows)
        Dim changedRows As New List(Of DataRow)(From r As DataRow In source Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
        Dim newRows As New List(Of DataRow)

        For Each changedRow As DataRow In changedRows.ToArray()
            Dim rowID As Object = changedRow("ID")
            Dim cachedRow As DataRow = cachedRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))
            If cachedRow Is Nothing Then
                newRows.Add(changedRow)
            ElseIf keepChanges AndAlso cachedRow.RowState = DataRowState.Unchanged Then
                ' Rows without local edits take the database values outright.
                SyncLock ds.Tables(tableName)
                    ds.Merge(New DataRow() {changedRow}, False, MissingSchemaAction.Ignore)
                End SyncLock
                changedRows.Remove(changedRow)
            End If
        Next

        SyncLock ds.Tables(tableName)
            ds.Merge(changedRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Raised after the merge so the handlers get the cached rows.
        For Each newRow As DataRow In newRows
            Dim cached As DataRow = ds.Tables(tableName).Rows.Find(newRow("ID"))
            If cached IsNot Nothing Then RaiseEvent RowAddedEvent(cached, siteID)
        Next
    End Sub

#End Region

#Region "Get"

    ''' <summary>
    ''' The settings of the site, loaded first. Empty while the database cannot be reached.
    ''' </summary>
    Public Shared Function GetTransactionSettings(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.TransactionSettings)
        Populate(site.ID)
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.TransactionSettings)()

        Return (From row As DataRow In ds.Tables(tableName)
                Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), site.ID)
                Select New Global.Valvivio.TransactionSettings(row, site)).ToList()
    End Function

    ''' <summary>
    ''' The name of the setting with this ID: from the cache, else from the database; an empty string
    ''' when neither holds it (a setting not saved yet).
    ''' </summary>
    Public Shared Function GetTransactionSettingsName(ByVal transactionSettingsID As Guid) As String
        Dim row As DataRow = Find(transactionSettingsID)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Deleted Then Return row("Name").ToString()

        If Not DatabaseState.CanConnect Then Return String.Empty

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return String.Empty
            Using command As DbCommand = GetNewCommand("SELECT Name FROM TransactionSettings WHERE ID = @ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, transactionSettingsID))
                Dim name As Object = command.ExecuteScalar()
                If name Is Nothing OrElse IsDBNull(name) Then Return String.Empty
                Return name.ToString()
            End Using
        End Using
    End Function

#End Region

#Region "Add / Delete / Save"

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

#End Region

End Class

End Namespace
