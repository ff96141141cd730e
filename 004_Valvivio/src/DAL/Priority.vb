Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' Shared cache of the Priority rows: the priorities a site ranks its events by.
''' </summary>
Friend Class Priority

    Private Shared tableName As String = "Priority"
    Private Shared table As DataTable
    ''' <summary>
    ''' The adapter is built once, when the type initializes, and Populate and Save reuse it and its
    ''' commands.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        selectCommand.CommandText = "SELECT * FROM [Priority] WHERE Site_ID = @Site_ID"
        ' The select command keeps its own connection, created here once and reused for every
        ' reload through this adapter.
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        ' The inserted and updated rows read their new RowVersion back.
        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The trailing SELECT looks up the row by the @ID just inserted. Under the command's
        ' default UpdatedRowSource, the returned value lands in the row's RowVersion column, so a
        ' later update or delete can match it.
        insertCommand.CommandText = "INSERT INTO [Priority] ([ID], [Site_ID], [Name], [Number]) VALUES (@ID, @Site_ID, @Name, @Number); SELECT [RowVersion] FROM [Priority] WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' New values come from the current version, and ID and RowVersion come from the original.
        ' The UPDATE therefore hits the row only if no one changed it since it was loaded.
        ' DbDataAdapter reports zero affected rows as a concurrency violation.
        updateCommand.CommandText = "UPDATE [Priority] SET [Site_ID] = @Site_ID, [Name] = @Name, [Number] = @Number WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; SELECT [RowVersion] FROM [Priority] WHERE ID = @Original_ID"
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)
        ' Deletes use the same RowVersion check, so a row changed by another writer is not
        ' removed.
        deleteCommand.CommandText = "DELETE FROM [Priority] WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' Reloads the priorities of one site.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' The lambda is passed unevaluated, so Reload sees this site's cached rows as they stand
        ' when it calls it. keepChanges and modifiedIDs pass through unchanged.
        Reload(tableName, theAdapter, "@Site_ID", siteID, Function() SiteRows(siteID), keepChanges, modifiedIDs)
    End Sub

    Public Shared Function SiteRows(ByVal siteID As Guid) As IEnumerable(Of DataRow)
        ' Without a schema there is no Site_ID column to filter on, so an empty sequence is
        ' returned instead.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
        ' The query is lazy and runs again on each enumeration. Deleted rows are skipped first
        ' because reading a field of a deleted row throws. Object.Equals compares boxed Guids, so
        ' a row whose Site_ID is DBNull never matches.
        Return From row As DataRow In ds.Tables(tableName)
               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), siteID)
               Select row
    End Function

    ''' <summary>
    ''' A new row of the site, already in the shared table (Added), or Nothing when the schema
    ''' cannot be read.
    ''' </summary>
    Public Shared Function Create(ByVal siteID As Guid) As DataRow
        ' The row is created with Site_ID set to siteID, so SiteRows picks it up at once.
        Dim row As DataRow = CreateRow(tableName, "Site_ID", siteID)
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    ''' <summary>
    ''' Add is for rows built elsewhere; a row from Create is already in the table.
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Unlike the Present3 save, this passes the table name along with the shared adapter and
        ' the caller's transaction.
        SaveRow(tableName, row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Find searches by primary key and returns Nothing when no row has that ID. Unlike
        ' SiteRows, it does not check the schema first.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

End Class

End Namespace
