Imports System.Data.Common

Namespace DAL

''' <summary>
''' The reload shared by the data classes of the parts of an event setting (logging filter,
''' response instruction, actions, escalations) and of a site's priorities and sounds: one owner's
''' rows are read through the adapter's select command and merged into the shared table; and the
''' cached rows an event setting's link table ties to it.
''' </summary>
Friend Module EventSettingsRows

    ''' <summary>
    ''' Fills a copy of the shared table with the rows the select command returns for ownerID (its
    ''' one parameter, parameterName), then brings the cache in line: the owner's cached rows the
    ''' database no longer holds leave the table, except rows added here and not saved yet and, with
    ''' keepChanges, the rows of modifiedIDs; the fetched rows are merged, and with keepChanges the
    ''' local edits of a row win. Returns False when the database cannot be read.
    ''' </summary>
    Friend Function Reload(ByVal tableName As String, ByVal adapter As DbDataAdapter, ByVal parameterName As String, ByVal ownerID As Guid,
                           ByVal ownerRows As Func(Of IEnumerable(Of DataRow)), ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid)) As Boolean

        If Not DatabaseState.CanConnect Then Return False

        Dim table As DataTable = ds.Tables(tableName)
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False

        Dim source As DataTable = table.Clone()

        ' The adapter, its parameter and its connection are shared by all callers.
        SyncLock adapter.SelectCommand
            adapter.SelectCommand.Parameters(parameterName).Value = ownerID
            If Not OpenConnection(adapter.SelectCommand.Connection) Then Return False
            Try
                adapter.Fill(source)
            Finally
                adapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        SyncLock table
            For Each row As DataRow In ownerRows().ToArray()
                If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Deleted Then Continue For
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(CType(row("ID"), Guid)) Then Continue For
                If source.Rows.Find(row("ID")) Is Nothing Then table.Rows.Remove(row)
            Next

            ds.Merge(source.Rows.Cast(Of DataRow)().ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Saves a row through the adapter; a row created but not yet in the shared table is added
    ''' first so that it is inserted.
    ''' </summary>
    Friend Sub SaveRow(ByVal tableName As String, ByVal row As DataRow, ByVal adapter As DbDataAdapter, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        If row.RowState = DataRowState.Detached Then Return
        Common.Save(row, adapter, transaction)
    End Sub

    ''' <summary>
    ''' The cached rows of the table that the link table ties to the event setting (its
    ''' TransactionSettings_ID column against the row's ID in itemColumn); none while either table
    ''' has no schema yet.
    ''' </summary>
    Friend Function LinkedRows(ByVal table As DataTable, ByVal linkTableName As String, ByVal itemColumn As String, ByVal transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        If table.Columns.Count = 0 OrElse ds.Tables(linkTableName).Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()

        Return From link As DataRow In ds.Tables(linkTableName)
               Where link.RowState <> DataRowState.Deleted AndAlso Object.Equals(link("TransactionSettings_ID"), transactionSettingsID)
               From row As DataRow In table
               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("ID"), link(itemColumn))
               Select row
    End Function

End Module

End Namespace
