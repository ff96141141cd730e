' Keeps the links between sites and groups in the shared dataset and hands them out as Group
' objects. SiteGroupChanged fires when the cached table commits, deletes or rolls back a row, or
' receives one already unchanged. Populate loads one site's links into a scratch table and drops
' cached rows the database no longer has. It can carry pending local edits along, then merges the
' scratch rows into the cache. GetSiteGroups calls Populate before it joins. Save writes rows
' through the shared adapter, and AcceptChanges then removes rows whose Deleted column is true.
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class JoinSiteGroups

#Region "Regular"
    Protected Shared tableName As String = "SiteGroups"
    Private Shared table As DataTable
    ''' <summary>
    ''' Create fills these two columns, which together make up the row key used by Find and by
    ''' Populate.
    ''' </summary>
    Protected Shared firstColumnName As String = "Site_ID"
    Protected Shared secondColumnName As String = "Group_ID"
    Private Shared theAdapter As DbDataAdapter = CreateSiteGroupsDataAdapter()
    ''' <summary>
    ''' Listeners receive the table's row event arguments unchanged, so they see the row and the
    ''' action that caused the event.
    ''' </summary>
    Public Shared Event SiteGroupChanged(ByVal e As DataRowChangeEventArgs)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        ' The handlers are attached once, when the class is first used, and only to this shared
        ' table instance.
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub

#Region "Select"
    Private Shared Function CreateSiteGroupsDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        selectCommand.CommandText = "SELECT * FROM SiteGroups WHERE Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSiteGroups"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSiteGroups"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "DELETE FROM SiteGroups WHERE Site_ID = @Original_Site_ID AND Group_ID = @Original_Group_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

    ''' <summary>
    ''' When preserveChanges is False, database values replace local edits on every cached row of
    ''' this site. When it is True, edited rows are merged into the fetched data first.
    ''' </summary>
    Public Shared Sub Populate(ByVal id As Guid, ByVal preserveChanges As Boolean)
        If Not DatabaseState.CanConnect Then
            Return
        ElseIf table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            Return
        End If

        ' Loads the site's groups first, so the join in GetSiteGroups can match them.
        Group.Populate(id, preserveChanges, Nothing)
        ' This is to load rows that may need to be saved again with different values
        Dim temp As DataTable = table.Clone
        ' The select command and its parameter are shared, so the lock keeps another caller from
        ' changing the site ID during the fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = id

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' A failed open clears CanConnect, so later Populate calls stop at the first
                ' check.
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(temp)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        ' Get the rows from the main table with the new data
        Dim selectedRows As DataRow() = table.Select(String.Format("Site_ID='{0}'", id))
        ' Get the changes (which may or may not get preserved), we assume that either they already exist in the select statement or are changes to be saved
        Dim preservedChanges As DataTable = table.Clone
        ' The parallel loop below imports into preservedChanges from several threads, so each
        ' import takes this lock; removals from the cache take the table's lock.
        Dim preservedChangesLock As New Object
        ' Modify only the rows that are not to be saved (like changes in the database when we have changes pending)
        Parallel.ForEach(Of DataRow)(selectedRows, Sub(row As DataRow)
                                                       ' If the row was added then we need to keep it as is.
                                                       If Not row.RowState = DataRowState.Added Then
                                                           ' Rows that were added locally, and detached rows,
                                                           ' are left as they are. Every other row is checked
                                                           ' against the fresh data.
                                                           If Not row.RowState = DataRowState.Detached Then
                                                               Dim rows = temp.Rows
                                                               ' The lookup uses the Original key, so a row edited
                                                               ' locally is matched by the key it was loaded with.
                                                               ' A row loaded as (S, G1) and changed to G2 is
                                                               ' looked up as (S, G1).
                                                               Dim foundRow As DataRow = rows.Find(New Object() {row("Site_ID", DataRowVersion.Original), row("Group_ID", DataRowVersion.Original)})
                                                               ' Remove the row if exists as is added only before saving.  If it's not in the database it should just be an added row that's not saved
                                                               If foundRow Is Nothing Then
                                                                   SyncLock table
                                                                       ' The database no longer has this row, so it is
                                                                       ' removed from the cache whatever its pending state.
                                                                       table.Rows.Remove(row)
                                                                   End SyncLock
                                                               Else
                                                                   If Not row.RowState = DataRowState.Unchanged Then
                                                                       SyncLock preservedChangesLock
                                                                           ' Only rows that still exist in the database and
                                                                           ' carry pending changes are copied, together with
                                                                           ' their row state.
                                                                           preservedChanges.ImportRow(row)
                                                                       End SyncLock
                                                                   End If
                                                               End If
                                                           End If
                                                       End If

                                                   End Sub)
        ' Local edits are merged only when the caller asks for them and at least one was found;
        ' otherwise temp holds database values only.
        If preserveChanges Then
            If preservedChanges.Rows.Count > 0 Then
                temp.Merge(preservedChanges, True)
            End If
        End If

        SyncLock table
            ' preserveChanges False lets the fetched values overwrite cached rows with a matching
            ' key.
            table.Merge(temp, False)
        End SyncLock

        ' The scratch tables are released once their rows have been merged.
        preservedChanges.Dispose()
        temp.Dispose()
    End Sub

    Public Shared Function GetSiteGroups(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Group)
        ' Make sure that the table is populated
        Populate(site.ID, False)

        ' Make sure that the underlying table was populated
        If table.Columns.Count = 0 OrElse ds.Tables("Group").Columns.Count = 0 Then
            ' Either schema may have failed to load, so an empty set is returned instead of a join
            ' over missing columns.
            Return Enumerable.Empty(Of Valvivio.Group)()
        End If

        ' The query is deferred: each enumeration runs the join again on the cache and builds new
        ' Group objects. The Where clause limits it to this site's links.
        Return From otherTableRow In ds.Tables("Group").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) Join joinTableRow In ds.Tables(tableName) On otherTableRow("ID") Equals joinTableRow("Group_ID")
               Where Equals(joinTableRow("Site_ID"), site.ID)
               Select New Valvivio.Group(otherTableRow, site)

    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Returns a detached row. Add or the callers of Save must put it into the table.
    ''' </summary>
    Public Shared Function Create(ByVal firstColumnID As Guid, ByVal secondColumnID As Guid) As DataRow
        Dim newRow As DataRow = ds.Tables(tableName).NewRow
        newRow(firstColumnName) = firstColumnID
        newRow(secondColumnName) = secondColumnID
        Return newRow
    End Function

#End Region

#Region "Find"
    Public Shared Function Find(ByVal siteID As Guid, ByVal groupID As Guid) As DataRow
        ' Returns Nothing when the key pair is not cached.
        Return ds.Tables(tableName).Rows.Find({siteID, groupID})
    End Function

#End Region

#Region "Save"
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        ' Unlike the other join class, detached rows are not added to the table here before
        ' saving.
        Common.Save(rows, theAdapter, transaction)
    End Sub

#End Region

#Region "Delete"
    Public Shared Sub Delete(ByVal rowACU As DataRow)
        DeleteRow(rowACU)
    End Sub

#End Region

#Region "Add"
    Public Shared Sub Add(ByVal row As DataRow)
        ' No duplicate check is made here, unlike Add in the response instruction class.
        AddRow(row, tableName)
    End Sub

#End Region

#Region "AcceptChanges"
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
        ' Rows flagged in the Deleted column are dropped from the cache after the commit. Removing
        ' a row raises RowDeleted, so SiteGroupChanged fires for it.
        If CBool(row("Deleted")) Then
            row.Table.Rows.Remove(row)
        End If
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
        For Each row As DataRow In rows
            If CBool(row("Deleted")) Then
                row.Table.Rows.Remove(row)
            End If
        Next
    End Sub

#End Region

#Region "Events"
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' A plain Rows.Add leaves the row in the Added state, so only rows that arrive already
        ' accepted raise the event on Add. Edits to a row raise it only when they are committed or
        ' rolled back.
        If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse e.Action = DataRowAction.Delete OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
            RaiseEvent SiteGroupChanged(e)
        End If
    End Sub

#End Region


#End Region

End Class
End Namespace
