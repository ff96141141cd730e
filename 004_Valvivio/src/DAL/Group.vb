Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
  Friend Class Group

    Private Shared tableName As String = "Group"
    ''' <summary>
    ''' The adapter and table are Shared, so a single instance serves every site and every thread.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateGroupDataAdapter()
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#Region "Data Adapter"
    Private Shared Function CreateGroupDataAdapter() As DbDataAdapter
      'Insert, update and delete commands for groups taken from generated stored procedures
      'in the database. READ ONLY!

      Dim d As DbDataAdapter = GetNewDataAdapter()

      Dim selectCommand As DbCommand = GetNewCommand(90)
      Dim insertCommand As DbCommand = GetNewCommand(90)
      Dim updateCommand As DbCommand = GetNewCommand(90)
      Dim deleteCommand As DbCommand = GetNewCommand(90)

      With selectCommand
        ' Group is a reserved word in T-SQL, which is why it is bracketed throughout.
        .CommandText = "SELECT [Group].* FROM [Group] INNER JOIN SiteGroups ON [Group].ID = SiteGroups.Group_ID " &
                       "WHERE SiteGroups.Site_ID = @Site_ID AND [Group].Deleted = 0 Order By [Group].[Number] ASC"
        .Connection = GetNewConnection()
        .Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      End With
      d.SelectCommand = selectCommand

      With insertCommand
        .CommandText = "InsertGroup"
        .CommandType = CommandType.StoredProcedure
        .Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IsEPlex", DbDataType.Bit, 1, "IsEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IntrusionUserNumber", DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
      End With
      d.InsertCommand = insertCommand

      With updateCommand
        .CommandText = "UpdateGroup"
        .CommandType = CommandType.StoredProcedure
        .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IsEPlex", DbDataType.Bit, 1, "IsEPlex", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@IntrusionUserNumber", DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update matches on the original ID and original RowVersion. A row changed in the database
        ' since it was loaded therefore matches nothing.
        .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        .Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
      End With
      d.UpdateCommand = updateCommand


      With deleteCommand
        .CommandText = "sp_deleteGroup"
        .CommandType = CommandType.StoredProcedure
        ' Only the delete raises its CommandTimeout, to 300.
        .CommandTimeout = 300
        .Parameters.Add(CreateParameter("@groupID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' @principalID has no source column. Its value is set in Delete from the current principal
        ' just before each delete.
        .Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
      End With
      d.DeleteCommand = deleteCommand

      CreateGroupDataAdapter = d

    End Function
#End Region
#Region "Populate"
    ''' <summary>
    ''' Iterates query results, adds them into the dataset and reconciles changes
    ''' </summary>
    ''' <param name="siteID"></param>
    ''' <param name="keepChanges">If <c>True</c>, does not reject modified rows if the data adapter selects them again (ex. a deleted row being changed back to <c>deleted = 0</c>)</param>
    Public Shared Sub Populate(ByVal siteID As Guid, _
                               Optional ByVal keepChanges As Boolean = False, _
                               Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
      If DatabaseState.CanConnect = False Then
        Return
      End If
      ' The schema is loaded lazily. If it cannot be filled, nothing is queried.
      If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
        Return
      End If

#Region "Main Query"
      ' Clone copies only the schema, including the primary key, so the query fills a separate
      ' table and Rows.Find works on it.
      Dim groupTable As DataTable = ds.Tables(tableName).Clone()
      ' The adapter, its select parameter and its connection are shared by every caller, so
      ' setting the site, opening and filling must stay inside this lock.
      SyncLock (theAdapter)
        theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID

        Try
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception
          LogError(ex.ToString())
          ' Once this flag is cleared, Populate and GetGroupAccessLevels return at their first
          ' check without touching the database.
          DatabaseState.CanConnect = False
          Return
        End Try

        Try
          theAdapter.Fill(groupTable)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock
#End Region

#Region "Get the current to-be-modified data"
      ' Get any deleted rows so that we know which rows get removed from the merge.
      Dim deletedRows = From groupRow In ds.Tables("Group").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) _
                        Join joinTableRow In ds.Tables("SiteGroups") _
                        On groupRow("ID") Equals joinTableRow("Group_ID") _
                        Where Object.Equals(joinTableRow("Site_ID"), siteID) _
                        Select groupRow

#End Region

#Region "Alter the results based on the connected clients changes"
      ' The extra reload runs only when local changes are kept and at least one modified ID is
      ' given.
      If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
        Dim sb As New StringBuilder()
        For Each modifiedID In modifiedIDs
          ' For each ID that has been modified, check if it exists in the grouptable
          ' If it is missing, add it in
          If groupTable.Rows.Find(modifiedID) Is Nothing Then
            ' Guid.ToString only yields hex digits and dashes, which is what lets the IDs be
            ' quoted straight into the IN list.
            sb.Append(String.Format("'{0}',", modifiedID.ToString()))
          End If
        Next
        If sb.Length > 0 Then
          'This is now adding any removed Group as we send them when other site are updated to prevent confusing sites.
          sb.Remove(sb.Length - 1, 1)
          Using conn = GetNewConnection()

            ' No Site_ID or Deleted filter is applied here, so rows that the main query leaves out
            ' are loaded anyway. For two IDs the list reads 'id1','id2'.
            Using adapter = GetNewDataAdapter(String.Format("SELECT * FROM [Group] WHERE ID IN ({0})", sb.ToString()), conn, 90)
              Try
                conn.Open()
              Catch ex As Exception
                LogError(ex.ToString())
                DatabaseState.CanConnect = False
                ' Returning here leaves the local dataset exactly as it was before the call.
                Return
              End Try
              ' Rows land in the same groupTable as the main query, so they go through the same
              ' RowVersion check and merge below.
              adapter.Fill(groupTable)
            End Using
          End Using

        End If
      End If

#End Region

#Region "Merge the data from main query into the main dataset"

      'This deletes any rows that are marked for deletion in the local dataset
      For Each row In deletedRows.ToArray()
        ' Only delete rows that are currently in not modified. (Ie. the DB thinks they should be deleted)
        If groupTable.Rows.Find(row("ID")) Is Nothing Then
          ' This removes the row outright rather than marking it Deleted, so no delete is sent to
          ' the database on the next save.
          SyncLock ds.Tables(tableName)
            ds.Tables(tableName).Rows.Remove(row)
          End SyncLock
        End If
      Next

      'This *need* to deal with the updated Group (ex. Reset the Group != Delete the Group)
      groupTable.Rows.Cast(Of DataRow)().Where(Function(r As DataRow)
                                                  Dim localRow As DataRow
                                                  Dim isChanged As Boolean = True
                                                  localRow = ds.Tables(tableName).Rows.Find(r("ID"))
                                                  If Not localRow Is Nothing AndAlso localRow.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(localRow("RowVersion")) Then
                                                    ' A row whose RowVersion matches the local copy is
                                                    ' unchanged on the server and is dropped from the
                                                    ' merge. A row that is new locally, or has a null
                                                    ' local RowVersion, is always kept.
                                                    isChanged = TimestampOperators.Compare(r("RowVersion"), localRow("RowVersion")) <> 0
                                                  End If
                                                  Return Not isChanged
                                                End Function).ToList().ForEach(Sub(r) groupTable.Rows.Remove(r))

      Dim toBeAdded As New List(Of DataRow)
      Dim toBeAccepted As New List(Of DataRow)
      If keepChanges Then
        For Each row In groupTable.Rows
          Dim rowID As Guid = CType(row("ID"), Guid)
          ' deletedRows is a deferred query, so here it is run again and no longer returns the
          ' rows removed above. Only a fresh row whose local copy still exists and is Unchanged is
          ' picked up.
          Dim localDr = deletedRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))
          If (Not localDr Is Nothing) AndAlso localDr.RowState = DataRowState.Unchanged Then
            toBeAdded.Add(CType(row, DataRow))
            toBeAccepted.Add(CType(row, DataRow))
          End If
        Next
      End If

      ' clean up the concurrency lock before doing a merge so that any listeners to collection changed events can bump the refcount if required.
      SyncLock ds.Tables(tableName)
        ' so it kinda sucks here. If we "keepchanges", then we are going to live with those local changes persisting after the merge 
        ' (this is obviously a bad thing) - but in the multithread service situation we may get some valid unrequited changes (ie removals, adds)
        ' that get pulled up in the incremental update and we will be reverting them. Because when the merge is done these previously deleted
        ' things will have been marked as 'added', and they will be returned by the next incremental update.
        ' Anyway - this merge appears to be a pointless side effect of doing the merge with existing records so lets just add the stuff in 
        ' here.
        If toBeAdded.Count > 0 Then
          ' These rows are merged as DataRows with preserveChanges False, so server values
          ' overwrite the unchanged local copies.
          ds.Merge(toBeAdded.ToArray(), False, MissingSchemaAction.Ignore)
        End If


        ' These rows were already merged above. Removing them keeps the table merge below from
        ' applying them a second time.
        toBeAccepted.ForEach(Sub(r) groupTable.Rows.Remove(r))

        If groupTable.Rows.Count > 0 Then
          ' With keepChanges True, current values of locally modified rows survive the merge. With
          ' False, the server values win and are then reset below.
          ds.Tables(tableName).Merge(groupTable, keepChanges, MissingSchemaAction.Ignore)
          If keepChanges = False Then
            'Reject any changes made to this datasource
            ' The linq statement only finds modified datarow versions and rejects their changes.
            ' Because certain fields like peoples name change to include (Deleted) prefixes, these are also WRONG in the dataset changed records buffer
            ' now recordings merged in from the SELECT query. So what this does is simply force the original 'rejected' setting of dataset.
            ' all changes to the original records merged from the SQL queries will be lost.
            Dim modifiedRows = From dr As DataRow In ds.Tables(tableName) _
                                Where dr.RowState = DataRowState.Modified _
                                Select dr
            For Each dr In modifiedRows
              ' Only rows in Modified state are reset to their original values. Added rows keep
              ' their local edits.
              dr.RejectChanges()
            Next
          End If
        End If
      End SyncLock
      ' now catch a few other little cases of active records that have finished their deletion but
      ' are base real estate so we cant delete them so just mark the deleted field.
      If (keepChanges) AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
        Dim unDeletedRecords = From r In ds.Tables(tableName).Rows.Cast(Of Object)() _
                               Where DirectCast(r, DataRow).RowState <> DataRowState.Deleted AndAlso ((r("Deleted") = True) And (modifiedIDs.Contains(CType(r("ID"), Guid))))
        For Each uR In unDeletedRecords
          ' On a row that was Unchanged, this makes it Modified, so the next save sends Deleted =
          ' 0 for it.
          uR("Deleted") = False
        Next


      End If
#End Region

    End Sub

#End Region

    Public Shared Function Find(ByVal groupID As Guid) As DataRow
      ' The key array has a single element because the table is keyed on ID alone.
      Return ds.Tables(tableName).Rows.Find(New Object() {groupID})
    End Function

    Public Shared Function Create() As DataRow
      Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
      ' DirectCast throws InvalidCastException when the current principal is not a
      ' ValvivioPrincipal.
      theAdapter.DeleteCommand.Parameters("@principalID").Value = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).ID
      DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
      Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
      Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
      AddRow(row, tableName, True)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
      Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
      Common.AcceptChanges(rows)
    End Sub

    Public Shared Sub CreateGroups(ByVal transaction As DbTransaction, _
                                     ByVal siteID As Guid, _
                                     ByVal userID As Guid, _
                                     ByVal groupText As String, _
                                     ByVal maxGroups As Integer)

      ' Taking one UTC timestamp means every group created by this call shares the same @updated
      ' value.
      Dim updated As DateTime = DateTime.UtcNow

      Using command As DbCommand = GetNewCommand(90)
        command.Connection = transaction.Connection
        command.Transaction = transaction
        command.CommandText = "sp_InsertGroups"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(CreateParameterWithValue("@siteID", DbDataType.UniqueIdentifier, 16, siteID))
        command.Parameters.Add(CreateParameterWithValue("@updateBy", DbDataType.UniqueIdentifier, 16, userID))
        command.Parameters.Add(CreateParameterWithValue("@maxGroups", DbDataType.Int, 4, maxGroups))
        ' The size of @groupText is fixed at 47 characters.
        command.Parameters.Add(CreateParameter("@groupText", DbDataType.NVarChar, 47))
        command.Parameters("@groupText").Value = groupText
        command.Parameters.Add(CreateParameterWithValue("@updated", DbDataType.DateTime, 8, updated))
        command.ExecuteNonQuery()
      End Using

    End Sub

    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
      ' Only groups joined to this site through SiteGroups count toward the maximum.
      Return Common.GetMaxRowVersion((From row In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) _
        Join jRow In ds.Tables("SiteGroups") On row("ID") Equals jRow("Group_ID") _
         Where CType(jRow("Site_ID"), Guid).Equals(siteID) Select row))
    End Function

    Friend Shared Function GetGroupAccessLevels(ByVal group_ID As Guid) As DataSet
      If DatabaseState.CanConnect = False Then
        Return Nothing
      End If

      Dim queryString As String
      Dim groupList As New DataSet

#Region "Door Group Access Levels"
      'Gets the timezone, flattens multiple readers to a door and sorts by door number.
      Dim doorGroupAccessLevelTable As New DataTable("DoorGAL")
      doorGroupAccessLevelTable.Columns.Add("Name", GetType(String))
      doorGroupAccessLevelTable.Columns.Add("ID", GetType(Guid))
      doorGroupAccessLevelTable.Columns.Add("TimeZoneName", GetType(String))
      doorGroupAccessLevelTable.Columns.Add("Color", GetType(String))

#End Region

#Region "Elevator Group Access Levels"
      Dim elevatorGroupAccessLevelTable As New DataTable("ElevatorGAL")
      elevatorGroupAccessLevelTable.Columns.Add("Name", GetType(String))
      elevatorGroupAccessLevelTable.Columns.Add("ID", GetType(Guid))
      elevatorGroupAccessLevelTable.Columns.Add("TimeZoneName", GetType(String))
      elevatorGroupAccessLevelTable.Columns.Add("Color", GetType(String))

#End Region

#Region "EPlex Group Access Levels"
      Dim EPlexGroupAccessLevelTable As New DataTable("EplexGAL")
      EPlexGroupAccessLevelTable.Columns.Add("Name", GetType(String))
      EPlexGroupAccessLevelTable.Columns.Add("ID", GetType(Guid))
      EPlexGroupAccessLevelTable.Columns.Add("TimeZoneName", GetType(String))
      EPlexGroupAccessLevelTable.Columns.Add("Color", GetType(String))

#End Region

      ' '#88b7e0' is the colour for ordinary time zones. Special time zones have it replaced after
      ' the fill.
      queryString = ("SELECT Door.Name, TimeZone.ID, TimeZone.Name AS TimeZoneName, '#88b7e0' AS Color " &
        "FROM DoorGroupAccessLevel " &
                    "JOIN TimeZone ON DoorGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                    "JOIN DoorReaders ON DoorGroupAccessLevel.Reader_ID = DoorReaders.Reader_ID " &
                    "JOIN Door ON DoorReaders.Door_ID = Door.ID " &
                    "WHERE Group_ID = @Group_ID " &
                    "ORDER BY Door.Number")
      Dim queryStringE As String = ("SELECT [Floor].Name, TimeZone.ID, TimeZone.Name AS TimeZoneName, '#88b7e0' AS Color " &
        "FROM ElevatorGroupAccessLevel " &
                                    "JOIN TimeZone ON ElevatorGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                                    "JOIN [Floor] ON ElevatorGroupAccessLevel.Floor_ID = [Floor].ID " &
                                    "WHERE Group_ID = @Group_ID " &
                                    "ORDER BY [Floor].Number")
      Dim queryStringEP As String = ("SELECT EPlexDoor.Name, TimeZone.ID, TimeZone.Name AS TimeZoneName, '#88b7e0' AS Color " &
                                 "FROM EPlexGroupAccessLevel " &
                                 "JOIN TimeZone ON EPlexGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                                 "JOIN EPlexDoor ON EPlexGroupAccessLevel.EPlexDoor_ID = EPlexDoor.ID " &
                                 "WHERE Group_ID = @Group_ID " &
                                   "ORDER BY EPlexDoor.Number")

      Using cn As DbConnection = GetNewConnection(True)
        ' A failed open returns Nothing, the same as an unreachable database, so callers have to
        ' handle Nothing.
        If Not OpenConnection(cn) Then
          Return Nothing
        End If
        Using cmd As DbCommand = GetNewCommand(queryString, cn, 90)
          cmd.Parameters.Add(CreateParameterWithValue("Group_ID", DbDataType.UniqueIdentifier, group_ID))
          Using da As DbDataAdapter = GetNewDataAdapter(cmd, 90)
            da.Fill(doorGroupAccessLevelTable)
          End Using
        End Using
        Using cmdE As DbCommand = GetNewCommand(queryStringE, cn, 90)
          cmdE.Parameters.Add(CreateParameterWithValue("Group_ID", DbDataType.UniqueIdentifier, group_ID))
          Using da As DbDataAdapter = GetNewDataAdapter(cmdE, 90)
            da.Fill(elevatorGroupAccessLevelTable)
          End Using
        End Using
        Using cmdEP As DbCommand = GetNewCommand(queryStringEP, cn, 90)
          cmdEP.Parameters.Add(CreateParameterWithValue("Group_ID", DbDataType.UniqueIdentifier, group_ID))
          Using da As DbDataAdapter = GetNewDataAdapter(cmdEP, 90)
            da.Fill(EPlexGroupAccessLevelTable)

          End Using
        End Using
      End Using

      'skin each table and name timezones
      For Each row As DataRow In doorGroupAccessLevelTable.Rows
        ' The ID column holds the time zone ID, not the door, floor or EPlex door ID.
        Dim timeZoneID As Guid = row("ID")
        Select Case timeZoneID
          Case TimeZone.AllDayTimeZoneID
            row("TimeZoneName") = "24HR"
            row("Color") = "#8cb574"
          Case TimeZone.NATimeZoneID
            row("TimeZoneName") = Utils.GetResource("NoAccess")
            row("Color") = "#f90101"
        End Select
      Next
      For Each row As DataRow In elevatorGroupAccessLevelTable.Rows
        Dim timeZoneID As Guid = row("ID")
        Select Case timeZoneID
          Case TimeZone.AllDayTimeZoneID
            row("TimeZoneName") = "24HR"
            row("Color") = "#8cb574"
          Case TimeZone.NATimeZoneID
            row("TimeZoneName") = Utils.GetResource("NoAccess")
            row("Color") = "#f90101"
        End Select
      Next
      For Each row As DataRow In EPlexGroupAccessLevelTable.Rows
        Dim timeZoneID As Guid = row("ID")
        Select Case timeZoneID
          ' EPlex rows check AlwaysTimeZoneID and take their label from the "Always" resource, not
          ' the fixed "24HR" used for doors and elevators.
          Case TimeZone.AlwaysTimeZoneID
            row("TimeZoneName") = Utils.GetResource("Always")
            row("Color") = "#8cb574"
          Case TimeZone.NATimeZoneID
            row("TimeZoneName") = Utils.GetResource("NoAccess")
            row("Color") = "#f90101"
        End Select
      Next

      ' add all three tables to the dataset, so the query can actually return all.
      groupList.Tables.Add(doorGroupAccessLevelTable)
      groupList.Tables.Add(elevatorGroupAccessLevelTable)
      groupList.Tables.Add(EPlexGroupAccessLevelTable)
      ' Tables are added in the order door, elevator, EPlex, under the names DoorGAL, ElevatorGAL
      ' and EplexGAL.
      Return groupList
    End Function

  End Class
End Namespace
