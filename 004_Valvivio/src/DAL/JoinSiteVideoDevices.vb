Namespace DAL
Friend Class JoinSiteVideoDevices
    ''' <summary>
    ''' Name of the DataSet table that Populate, Add and Find work on, and of the schema loaded into
    ''' the shared table field.
    ''' </summary>
    Protected Const tableName As String = "SiteVideoDevices"
    ''' <summary>
    ''' Holds only the table's schema; Populate fills it on first use if the shared constructor left
    ''' it with no columns.
    ''' </summary>
    Private Shared table As DataTable
    Protected Shared theAdapter As System.Data.Common.DbDataAdapter

    ''' <summary>
    ''' The adapter is built before the schema is loaded, and every method depends on both.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Selects by site, inserts and updates through stored procedures, and deletes by composite
    ''' key, so the Save overloads can push any row state through this one adapter.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter
        Dim result As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter
        Dim command As System.Data.Common.DbCommand = Common.GetNewCommand(90)
        Dim command1 As System.Data.Common.DbCommand
        Dim command2 As System.Data.Common.DbCommand
        Dim command3 As System.Data.Common.DbCommand
        command1 = Common.GetNewCommand(90)
        command2 = Common.GetNewCommand(90)
        command3 = Common.GetNewCommand(90)
        command.CommandText = "SELECT * FROM SiteVideoDevices WHERE Site_ID = @Site_ID"
        ' Only the select command gets a connection here, so Populate opens and closes it itself.
        command.Connection = Common.GetNewConnection()
        command.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
        result.SelectCommand = command
    command1.CommandText = "InsertSiteVideoDevices"
    command1.CommandType = System.Data.CommandType.StoredProcedure
    command1.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
    command1.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", System.Data.DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
    result.InsertCommand = command1
    command2.CommandText = "UpdateSiteVideoDevices"
    command2.CommandType = System.Data.CommandType.StoredProcedure
    command2.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
    command2.Parameters.Add(Common.CreateParameter("@VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", System.Data.DataRowVersion.Current, False, System.Data.ParameterDirection.Input))
    ' The Original row versions let the update find the stored row even if a key column was
    ' changed in memory.
    command2.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
    command2.Parameters.Add(Common.CreateParameter("@Original_VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", System.Data.DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
    result.UpdateCommand = command2
    ' Deletes match on Original values because a deleted row has no Current version.
    command3.CommandText = "DELETE FROM SiteVideoDevices WHERE Site_ID = @Original_Site_ID AND VideoDevice_ID = @Original_VideoDevice_ID"
    command3.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", System.Data.DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
    command3.Parameters.Add(Common.CreateParameter("@Original_VideoDevice_ID", Enums.DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", System.Data.DataRowVersion.Original, False, System.Data.ParameterDirection.Input))
    result.DeleteCommand = command3
    Return result
    End Function

    Friend Shared Event RowAddedEvent(ByVal siteID As System.Guid, ByVal videoDeviceID As System.Guid)
    Friend Shared Event RowDeletedEvent(ByVal siteID As System.Guid, ByVal videoDeviceID As System.Guid)

    ''' <summary>
    ''' Makes the cached rows for one site match the database, removing rows that have gone and
    ''' merging rows that are new.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
  ' Does nothing while the database is marked unreachable.
  If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
  If table.Columns.Count = 0 Then
    If Not Common.FillSchema(table) Then Exit Sub
  End If

  ' When the caller keeps local changes and the site was modified, the cache is left alone.
  If (keepChanges And wasModified) Then Exit Sub

  ' Clone copies the structure and primary key but no rows, so the Find below can look up by key
  ' in the fetched rows.
  Dim locatedInDatabase As DataTable = Common.ds.Tables(tableName).Clone()

  ' The select command and its connection are shared, so setting the parameter, opening, filling
  ' and closing must not overlap between threads.
  SyncLock theAdapter.SelectCommand
    theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
    Try
      theAdapter.SelectCommand.Connection.Open()
    Catch ex As Exception
      ErrorManagement.LogError(ex.ToString)
      ' Marks the database as unreachable, so later calls return early at the first check.
      DbExtensions.DatabaseState.CanConnect = False
      Return
    End Try
    Try
      theAdapter.Fill(locatedInDatabase)
    Finally
      theAdapter.SelectCommand.Connection.Close()
    End Try
  End SyncLock

  ' Deleted rows are skipped so their fields are never read. The query is deferred and runs again
  ' at each use.
  Dim alreadyHave As IEnumerable(Of DataRow) = From row As DataRow In Common.ds.Tables(tableName).AsEnumerable() _
                                               Where row.RowState <> DataRowState.Deleted _
                                               AndAlso Equals(row.Item("Site_ID"), siteID) _
                                               Select row

  SyncLock Common.ds.Tables(tableName)
  ' ToArray takes a snapshot first, because the loop removes rows from the table the query reads.
  For Each row As DataRow In alreadyHave.ToArray
    If locatedInDatabase.Rows().Find(New Object() {row("Site_ID"), row("VideoDevice_ID")}) Is Nothing Then
      RaiseEvent RowDeletedEvent(row.Item("Site_ID"), row.Item("VideoDevice_ID"))
      ' Remove drops the row without marking it for deletion, so a later Save does not delete it
      ' in the database.
      Common.ds.Tables(tableName).Rows.Remove(row)
    End If
  Next
  End SyncLock

  ' Both sides belong to one site, so matching on VideoDevice_ID alone is enough. For example,
  ' with A and B cached and B and C in the database, A is removed, C is raised and merged, and B
  ' stays as it is.
  Dim foreignToAdd As New List(Of DataRow)(From row As DataRow In locatedInDatabase.Rows _
                                           Where (From local As DataRow In alreadyHave Where local.Item("VideoDevice_ID") = row("VideoDevice_ID")).FirstOrDefault Is Nothing _
                                           Select row)

  For Each row In foreignToAdd
    RaiseEvent RowAddedEvent(row.Item("Site_ID"), row.Item("VideoDevice_ID"))
  Next
  SyncLock Common.ds.Tables(tableName)
    ' keepChanges becomes Merge's preserveChanges flag, and columns the local table lacks are
    ' dropped.
    Common.ds.Merge(foreignToAdd.ToArray, keepChanges, MissingSchemaAction.Ignore)
  End SyncLock
    End Sub

    Public Shared Function Create(ByVal siteID As System.Guid, ByVal videoDeviceID As System.Guid) As DataRow
  Return Common.CreateRow(tableName, "Site_ID", siteID, "VideoDevice_ID", videoDeviceID)

    End Function

    Public Shared Sub Add(ByVal row As DataRow)
  ' A row whose composite key is already in the table is ignored, not added again.
  If Common.ds.Tables(tableName).Rows.Contains(New Object() {row("Site_ID"), row("VideoDevice_ID")}) Then
    Exit Sub
  End If
  Common.AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
  ' Unlike the removal in Populate, this goes through Common.DeleteRow.
  Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As System.Data.Common.DbTransaction)
  ' Both Save overloads use the shared adapter, so the commands built above decide the SQL that
  ' runs.
  Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As System.Data.Common.DbTransaction)
  Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
  Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
  Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(ByVal siteID As System.Guid, ByVal videoDeviceID As System.Guid) As DataRow
  ' Values go in primary-key order, Site_ID first, and the result is Nothing when no row matches.
  Return Common.ds.Tables(tableName).Rows.Find(New Object() {siteID, videoDeviceID})
    End Function


End Class
End Namespace
