' Keeps a cached, in-memory copy of DeviceStatus rows in the shared dataset and writes changes
' back, and sets the Dirty flag directly in the database for groups of devices. Populate reads one
' device's row into a private clone of the cached table and merges it in under a lock. GetStatus
' refreshes through Populate and then searches the cache under the same lock. A row from Create
' must go through Add before Save sends it through the shared adapter inside the caller's
' transaction. Each Mark method runs one UPDATE on the caller's transaction and connection, so
' committing or rolling back is left to the caller.
Namespace DAL
Friend Class DeviceStatus

    ''' <summary>
    ''' Built once by the shared constructor and used only by Save; its insert, update and delete
    ''' commands each carry their own connection.
    ''' </summary>
    Private Shared theAdapter As System.Data.Common.DbDataAdapter
    Private Shared tableName As String = "DeviceStatus"
    ''' <summary>
    ''' Receives the schema in the shared constructor; Populate checks its column count to decide
    ''' whether the schema has to be loaded again.
    ''' </summary>
    Private Shared table As System.Data.DataTable

    ''' <summary>
    ''' Runs once before any shared member is used, so the adapter and the schema table exist before
    ''' the first Populate or Save.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDeviceStatusDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDeviceStatusDataAdapter() As System.Data.Common.DbDataAdapter
        Dim adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter

        ' Each command gets the same 90 argument; the select command is given no connection here,
        ' while the other three each get a separate new one below.
        Dim commandSelect As System.Data.Common.DbCommand = Common.GetNewCommand(90)
        Dim commandInsert As System.Data.Common.DbCommand = Common.GetNewCommand(90)
        Dim commandUpdate As System.Data.Common.DbCommand = Common.GetNewCommand(90)
        Dim commandDelete As System.Data.Common.DbCommand = Common.GetNewCommand(90)

        ' DeviceStatus

        commandSelect.CommandText = "SELECT * FROM DeviceStatus WHERE Device_ID = @Device_ID"
        commandSelect.Parameters.Add(Common.CreateParameter("@Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = commandSelect

        ' Insert goes through a stored procedure with one parameter per column, all read from the
        ' row's Current version.
        commandInsert.CommandText = "InsertDeviceStatus"
        commandInsert.CommandType = CommandType.StoredProcedure
        commandInsert.Connection = Common.GetNewConnection
        commandInsert.Parameters.Add(Common.CreateParameter("@Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@Status", Valvivio.Enums.DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@TroubleStatus", Valvivio.Enums.DbDataType.Int, 4, "TroubleStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@ArmedStatus", Valvivio.Enums.DbDataType.Int, 4, "ArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@ArmedStatusReason", Valvivio.Enums.DbDataType.Int, 4, "ArmedStatusReason", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@DefaultArmedStatus", Valvivio.Enums.DbDataType.Int, 4, "DefaultArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", Valvivio.Enums.DbDataType.DateTime, 8, "ArmedStatusUpdateOn", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ArmedStatusUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@BatteryStatus", Valvivio.Enums.DbDataType.Int, 4, "BatteryStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@SignalStrength", Valvivio.Enums.DbDataType.Int, 4, "SignalStrength", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@LockDownStatus", Valvivio.Enums.DbDataType.Int, 4, "LockDownStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@NetworkStatus", Valvivio.Enums.DbDataType.Int, 4, "NetworkStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@CommsErrorCount", Valvivio.Enums.DbDataType.Int, 4, "CommsErrorCount", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@LastPolled", Valvivio.Enums.DbDataType.DateTime, 8, "LastPolled", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@TimedUnlock", Valvivio.Enums.DbDataType.DateTime, 8, "TimedUnlock", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@Dirty", Valvivio.Enums.DbDataType.Bit, 1, "Dirty", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@InService", Valvivio.Enums.DbDataType.Bit, 1, "InService", DataRowVersion.Current, True, ParameterDirection.Input))
        commandInsert.Parameters.Add(Common.CreateParameter("@MUExpectedSyncTime", Valvivio.Enums.DbDataType.DateTime, 8, "MUExpectedSyncTime", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.InsertCommand = commandInsert

        ' Update sends the same columns as the insert except InService and MUExpectedSyncTime,
        ' which are not passed, and adds @Original_Device_ID.
        commandUpdate.CommandText = "UpdateDeviceStatus"
        commandUpdate.CommandType = CommandType.StoredProcedure
        commandUpdate.Connection = Common.GetNewConnection
        commandUpdate.Parameters.Add(Common.CreateParameter("@Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@Status", Valvivio.Enums.DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@TroubleStatus", Valvivio.Enums.DbDataType.Int, 4, "TroubleStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@ArmedStatus", Valvivio.Enums.DbDataType.Int, 4, "ArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@ArmedStatusReason", Valvivio.Enums.DbDataType.Int, 4, "ArmedStatusReason", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@DefaultArmedStatus", Valvivio.Enums.DbDataType.Int, 4, "DefaultArmedStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", Valvivio.Enums.DbDataType.DateTime, 8, "ArmedStatusUpdateOn", DataRowVersion.Current, True, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateBy", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "ArmedStatusUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@BatteryStatus", Valvivio.Enums.DbDataType.Int, 4, "BatteryStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@SignalStrength", Valvivio.Enums.DbDataType.Int, 4, "SignalStrength", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@LockDownStatus", Valvivio.Enums.DbDataType.Int, 4, "LockDownStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@NetworkStatus", Valvivio.Enums.DbDataType.Int, 4, "NetworkStatus", DataRowVersion.Current, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@CommsErrorCount", Valvivio.Enums.DbDataType.Int, 4, "CommsErrorCount", DataRowVersion.Current, True, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@LastPolled", Valvivio.Enums.DbDataType.DateTime, 8, "LastPolled", DataRowVersion.Current, True, ParameterDirection.Input))
        ' Reads the Original row version, so the key the row was loaded with is sent even if
        ' Device_ID was changed in memory.
        commandUpdate.Parameters.Add(Common.CreateParameter("@Original_Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@TimedUnlock", Valvivio.Enums.DbDataType.DateTime, 8, "TimedUnlock", DataRowVersion.Current, True, ParameterDirection.Input))
        commandUpdate.Parameters.Add(Common.CreateParameter("@Dirty", Valvivio.Enums.DbDataType.Bit, 1, "Dirty", DataRowVersion.Current, True, ParameterDirection.Input))
        adapter.UpdateCommand = commandUpdate

        ' Delete must use the Original version because a row in the Deleted state has no Current
        ' values to read.
        commandDelete.CommandText = "DELETE FROM DeviceStatus WHERE Device_ID = @Original_Device_ID"
        commandDelete.Connection = Common.GetNewConnection
        commandDelete.Parameters.Add(Common.CreateParameter("@Original_Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = commandDelete

        Return adapter
    End Function

    ''' <summary>
    ''' Refreshes the cache for one device: it loads the matching database row into a clone of the
    ''' cached table, then merges that clone into the shared dataset.
    ''' </summary>
    Public Shared Sub Populate(ByVal deviceID As System.Guid)
        ' CanConnect is cleared by the failure branch below, so after one failed read every later
        ' call returns here at once until other code sets the flag again, and GetStatus then works
        ' only from rows already cached.
        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
        ' If the schema could not be loaded earlier, it is tried again now, and the method gives
        ' up when that also fails.
        If table.Columns.Count = 0 Then
            If Not Common.FillSchema(table) Then Exit Sub
        End If
        ' Clone copies only the structure, so the fill lands in a private table and needs no lock
        ' while the database is read.
        Dim adpDS As System.Data.DataTable = Common.ds.Tables(tableName).Clone

        Using cn As System.Data.Common.DbConnection = Common.GetNewConnection()
            Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand("SELECT * FROM DeviceStatus WHERE Device_ID = @Device_ID", cn, 90)
                cmd.Parameters.Add(Common.CreateParameter("@Device_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Device_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                ' The value is set directly because this command has no DataRow to take Device_ID
                ' from.
                cmd.Parameters.Item("@Device_ID").Value = deviceID
                Using adp As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, 90)
                    Try
                        cn.Open()
                        ' The fill happens outside the SyncLock, so a slow query does not block
                        ' readers of the cache.
                        adp.Fill(adpDS)
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        ' On any error the cache is left untouched, because the method returns
                        ' before the merge.
                        DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                End Using
            End Using
        End Using
        ' The lock is on the shared table object itself, the same object GetStatus locks, so a
        ' merge and a search never overlap.
        SyncLock Common.ds.Tables(tableName)
            ' With preserveChanges False, incoming database values replace the values of cached
            ' rows matched by primary key, including local edits not yet saved, and unmatched rows
            ' are added.
            Common.ds.Tables(tableName).Merge(adpDS, False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the first cached row for the device that is not marked Deleted, or Nothing when none
    ''' exists, for example when the database has no such row or could not be reached and nothing
    ''' was cached before.
    ''' </summary>
    Public Shared Function GetStatus(ByVal deviceID As System.Guid) As System.Data.DataRow
        Populate(deviceID)
        SyncLock Common.ds.Tables(tableName)
            ' The RowState test must come first: AndAlso then skips reading Device_ID on a deleted
            ' row, which would throw because such a row has no Current value.
            Dim Rows = From dr As DataRow In Common.ds.Tables(tableName) _
            Where dr.RowState <> DataRowState.Deleted AndAlso DirectCast(dr.Item("Device_ID"), Guid) = deviceID
            ' The query is deferred, so Count and ElementAtOrDefault each enumerate the table;
            ' both run inside the lock, so the table cannot change between them.
            If Rows.Count > 0 Then
                Return Rows.ElementAtOrDefault(0)
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a new row through Common.CreateRow with every non-nullable status column set.
    ''' Nullable columns such as LastPolled and TimedUnlock are left unset. The row still has to be
    ''' passed to Add and then Save.
    ''' </summary>
    Public Shared Function Create(ByVal deviceID As System.Guid) As System.Data.DataRow
        Dim dr As System.Data.DataRow = Common.CreateRow(tableName, "Device_ID", deviceID)
        dr("Status") = 0
        dr("TroubleStatus") = 0
        dr("ArmedStatus") = 0
        dr("ArmedStatusReason") = 0
        dr("DefaultArmedStatus") = 0
        dr("BatteryStatus") = 0
        dr("SignalStrength") = 0
        dr("LockDownStatus") = 0
        ' NetworkStatus is the only integer status that starts at 1 instead of 0.
        dr("NetworkStatus") = 1
        dr("Dirty") = 0
        dr("InService") = 0
        ' A fixed date is stored instead of leaving the column empty.
        dr("MUExpectedSyncTime") = New Date(2000, 1, 1)
        Return dr
    End Function

    ''' <summary>
    ''' Only a Detached row is added, so calling Add again on a row already in the table does
    ''' nothing instead of throwing.
    ''' </summary>
    Public Shared Sub Add(ByVal row As System.Data.DataRow)
        If row.RowState = DataRowState.Detached Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As System.Data.DataRow)
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Sends the row's pending change through the shared adapter, which chooses the insert, update
    ''' or delete command from the row state, within the given transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As System.Data.DataRow)
        Common.AcceptChanges(row)
    End Sub

    '****************************************************************************************************************
    'This sub marks all the doors of a door group dirty.
    '****************************************************************************************************************
    Public Shared Sub MarkDoorGroupDoorsDirty(ByVal DG As Valvivio.DoorGroup, ByVal transaction As System.Data.Common.DbTransaction)

        ' The command is created on the transaction's own connection, and setting Transaction
        ' makes the UPDATE part of the caller's unit of work.
        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            ' Only doors not flagged Deleted in the given door group are marked; the UPDATE ...
            ' FROM join limits the update to status rows that have a matching EPlexDoor.
            cmd2.CommandText = "UPDATE DeviceStatus SET Dirty = 1 " & _
                "FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID " & _
                "WHERE EPlexDoor.DoorGroup_ID = @DoorGroup_ID AND EPlexDoor.Deleted = 0 "

            cmd2.Parameters.Add(Common.CreateParameterWithValue("@DoorGroup_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, DG.ID))

            ' The number of affected rows is not checked, so a group with no doors is not an
            ' error.
            cmd2.ExecuteNonQuery()

        End Using

    End Sub


    '****************************************************************************************************************
    'This sub marks one specific EPlexDoors Dirty flag
    '****************************************************************************************************************
    Public Shared Sub MarkEPlexDoorDirty(ByVal EPD As Global.Valvivio.EPlexDoor, ByVal transaction As System.Data.Common.DbTransaction)

        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            ' No join and no Deleted filter: the status row whose Device_ID equals the door's ID
            ' is marked whatever the door's state.
            cmd2.CommandText = "UPDATE DeviceStatus SET Dirty = 1 " & _
                "WHERE Device_ID = @EPlexDoor_ID"

            cmd2.Parameters.Add(Common.CreateParameterWithValue("@EPlexDoor_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, EPD.ID))

            cmd2.ExecuteNonQuery()

        End Using

    End Sub


    '****************************************************************************************************************
    'This sub marks all the EPLEX's dirty in a specific site.
    '****************************************************************************************************************
    Public Shared Sub MarkEPlexDoorsDirty(ByVal site As Global.Valvivio.Site, ByVal transaction As System.Data.Common.DbTransaction)

        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            ' The site is reached through the door's group, so a door is marked when its DoorGroup
            ' belongs to the site and the door is not deleted.
            cmd2.CommandText = "UPDATE DeviceStatus SET Dirty = 1 " & _
                "FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID " & _
                "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
                "WHERE DoorGroup.Site_ID = @Site_ID AND EPlexDoor.Deleted = 0 "

            cmd2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, site.ID))

            cmd2.ExecuteNonQuery()

        End Using

    End Sub


    ''' <summary>
    ''' Marks every door that any of the given credentials can reach through an EPlex access level.
    ''' The IDs go into a temporary table, then one UPDATE joins from it, and the table is dropped,
    ''' all in one batch.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As System.Data.Common.DbTransaction, ByVal credentialIDs As List(Of System.Guid))
        ' An empty list returns before any SQL is built, so no temporary table is created.
        If credentialIDs.Count = 0 Then Exit Sub
        Dim sql As String = "CREATE TABLE #credentialIDs([ID] [uniqueidentifier] NOT NULL); "
        For Each id As Guid In credentialIDs
            ' Each Guid is written into the batch as text, so two credentials produce two INSERT
            ' statements before the UPDATE.
            sql &= String.Format("INSERT INTO #credentialIDs (id) VALUES('{0}'); ", id.ToString)
        Next
        ' Credential, site group, access level, door status, then group, person and person type.
        ' Only EPlex groups, person types with EPlexPersonType above -1, and access levels whose
        ' time zone differs from TimeZone.NATimeZoneID count.
        sql &= "UPDATE DeviceStatus SET Dirty = 1 " & _
        "FROM #credentialIDs INNER JOIN CredentialSiteGroups ON #credentialIDs.ID = CredentialSiteGroups.Credential_ID " & _
        "INNER JOIN EPlexGroupAccessLevel ON CredentialSiteGroups.Group_ID = EPlexGroupAccessLevel.Group_ID " & _
        "INNER JOIN DeviceStatus ON EPlexGroupAccessLevel.EPlexDoor_ID = DeviceStatus.Device_ID  " & _
        "INNER JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID " & _
        "INNER JOIN PersonCredentials ON CredentialSiteGroups.Credential_ID = PersonCredentials.Credential_ID " & _
        "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " & _
        "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
        "WHERE [Group].IsEPlex = 1 AND PersonType.EPlexPersonType > -1 AND EPlexGroupAccessLevel.TimeZone_ID != @TimeZone_ID; " & _
        "DROP TABLE #credentialIDs; "
        ' The command is created through Common.GetNewCommand with the transaction's connection
        ' and a 90 argument, and joined to the transaction just before it runs.
        Using cmd2 As System.Data.Common.DbCommand = Common.GetNewCommand(sql, transaction.Connection, 90)
            cmd2.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
            cmd2.Transaction = transaction
            cmd2.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Same approach as the credential overload, but starting from person IDs: each person's
    ''' credentials, through their site groups, lead to the doors to mark.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorDirtyByPeople(ByVal transaction As System.Data.Common.DbTransaction, ByVal person_IDs As List(Of System.Guid))
        If person_IDs.Count = 0 Then Exit Sub
        Dim sql As String = "CREATE TABLE #personIDs([ID] [uniqueidentifier] NOT NULL); "
        For Each id As Guid In person_IDs
            sql &= String.Format("INSERT INTO #personIDs (id) VALUES('{0}'); ", id.ToString)
        Next
        ' The command is released in the Finally block, so it is disposed even when building or
        ' running the batch throws.
        Dim cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
        Try
            cmd2.Transaction = transaction
            ' CredentialSettingsBySite is joined on both credential and site, so only site groups
            ' that match a credential's site settings count, and the time zone test is part of the
            ' access level join.
            sql &= "UPDATE DeviceStatus SET Dirty = 1 " & _
            "FROM CredentialSettingsBySite CSBS " & _
            "INNER JOIN CredentialSiteGroups csg ON csg.Credential_ID = CSBS.Credential_ID AND csg.Site_ID = CSBS.Site_ID " & _
            "INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
            "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
            "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
            "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = csg.Credential_ID " & _
            "INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
            "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
            "INNER JOIN #personIDs ON #personIDs.ID = p.ID " & _
            "WHERE grp.IsEPlex = 1 AND pt.EPlexPersonType > -1; "
            sql &= "DROP TABLE #personIDs; "
            cmd2.CommandText = sql
            ' Access levels whose TimeZone_ID equals this fixed Guid are excluded from marking.
            cmd2.Parameters.Add(Common.CreateParameterWithValue("@NA_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            cmd2.ExecuteNonQuery()
        Finally
            If cmd2 IsNot Nothing Then cmd2.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Marks doors whose access level in the given site belongs to one of the listed EPlex groups.
    ''' With an empty list the batch still runs, but the temporary table stays empty and the join
    ''' marks nothing.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As System.Data.Common.DbTransaction, ByVal GroupIDs As List(Of System.Guid), ByVal site As Global.Valvivio.Site)
        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            Dim sql As String = "CREATE TABLE #groupIDs([ID] [uniqueidentifier] NOT NULL); "
            For Each id As Guid In GroupIDs
                sql &= String.Format("INSERT INTO #groupIDs (id) VALUES('{0}'); ", id.ToString)
            Next
            ' Joining to #groupIDs restricts the access levels to the listed groups, and
            ' EGAL.Site_ID limits them to the one site.
            sql &= "UPDATE DeviceStatus SET Dirty = 1 " & _
            "FROM EPlexGroupAccessLevel EGAL " & _
            "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
            "INNER JOIN #groupIDs grps ON grps.ID = EGAL.Group_ID " & _
            "INNER JOIN [Group] grp ON grp.ID = grps.ID " & _
            "WHERE EGAL.TimeZone_ID != @NA_TimeZone_ID AND grp.IsEPlex = 1 AND EGAL.Site_ID = @Site_ID; " & _
            "DROP TABLE #groupIDs; "
            cmd2.CommandText = sql
            cmd2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site.ID))
            cmd2.Parameters.Add(Common.CreateParameterWithValue("@NA_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            cmd2.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Same marking as the previous overload but with one named parameter per group instead of a
    ''' temporary table; the site filter is applied only when a site is passed.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorDirty(ByVal transaction As System.Data.Common.DbTransaction, ByVal grps As List(Of Valvivio.Group), Optional ByVal site As Global.Valvivio.Site = Nothing)
        ' This guard is needed because, with no groups, ids stays empty and the Remove call below
        ' would be asked for index -1 and throw.
        If grps.Count = 0 Then Exit Sub
        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            Dim sql As String = "UPDATE DeviceStatus SET Dirty = 1 " & _
            "FROM EPlexGroupAccessLevel EGAL " & _
            "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
            "INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID " & _
            "WHERE EGAL.TimeZone_ID != @NA_TimeZone_ID AND grp.IsEPlex = 1 AND EGAL.Group_ID IN ({0}) "
            Dim ids As String = String.Empty
            Dim c As Integer = 0
            For Each id As Valvivio.Group In grps
                c += 1
                ' The counter numbers the parameters from 1, so two groups add @Group_ID1 and
                ' @Group_ID2 and build " @Group_ID1, @Group_ID2,".
                cmd2.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group_ID{0}", c), Enums.DbDataType.UniqueIdentifier, 16, id.ID))
                ids &= String.Format(" @Group_ID{0},", c)
            Next
            ' Removes the trailing comma, turning the example into " @Group_ID1, @Group_ID2" for
            ' the IN list.
            ids = ids.Remove(ids.Length - 1, 1)
            If site IsNot Nothing Then
                ' The site clause is appended before String.Format, so the {0} placeholder in the
                ' earlier text is still filled in below.
                sql &= " AND EGAL.Site_ID = @Site_ID "
                cmd2.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, site.ID))
            End If
            cmd2.CommandText = String.Format(sql, ids)
            cmd2.Parameters.Add(Common.CreateParameterWithValue("@NA_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, New Guid("846E966E-0000-0000-0000-0000846E966E")))
            cmd2.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Marks every non-deleted door whose user list contains a user of one of the given person
    ''' types. The types become numbered parameters in an IN list, built the same way as in the
    ''' group overload.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorsDirty(ByVal transaction As System.Data.Common.DbTransaction, ByVal pTypes As List(Of Global.Valvivio.PersonType))
        If pTypes.Count = 0 Then Exit Sub
        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            ' The subquery joins doors to the vMUENTDoorUserList view by door Number and matches
            ' person types by EPlexPersonType. GROUP BY gives each door ID once before the outer
            ' UPDATE.
            Dim sql As String = "UPDATE DeviceStatus SET Dirty = 1 WHERE Device_ID IN " & _
            "( Select ED.ID " &
            "FROM EPlexDoor ED " &
            "INNER JOIN vMUENTDoorUserList VUsers ON VUsers.DoorID = ED.Number " &
            "INNER JOIN PersonType PT ON PT.EPlexPersonType = VUsers.UserTypeID " &
            "WHERE ED.Deleted = 0 AND PT.ID IN ({0}) GROUP BY ED.ID )"
            Dim ids As String = String.Empty
            Dim c As Integer = 0
            For Each id As Global.Valvivio.PersonType In pTypes
                c += 1
                cmd2.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Person_Type{0}", c), Enums.DbDataType.UniqueIdentifier, 16, id.ID))
                ids &= String.Format(" @Person_Type{0},", c)
            Next
            ' Safe only because the empty check above ensures at least one trailing comma to
            ' remove.
            ids = ids.Remove(ids.Length - 1, 1)
            cmd2.CommandText = String.Format(sql, ids)
            cmd2.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Marks non-deleted doors in every site that includes one of the given holidays with
    ''' IncludeInEPlex set, reaching the site through the door's DoorGroup.
    ''' </summary>
    Public Shared Sub MarkEPlexDoorsDirty(ByVal transaction As System.Data.Common.DbTransaction, ByVal MHs As List(Of MasterHoliday))
        If MHs.Count = 0 Then Exit Sub
        Using cmd2 As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd2.Transaction = transaction
            Dim sql As String = "UPDATE DeviceStatus SET Dirty = 1 " & _
            "FROM DeviceStatus INNER JOIN EPlexDoor ON EPlexDoor.ID = DeviceStatus.Device_ID " & _
            "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " & _
            "INNER JOIN SiteHolidays SH ON SH.Site_ID = DoorGroup.Site_ID " & _
            "WHERE EPlexDoor.Deleted = 0 AND SH.IncludeInEPlex = 1 AND " & _
            "SH.Holiday_ID IN ({0}) "
            Dim ids As String = String.Empty
            Dim c As Integer = 0
            For Each id As MasterHoliday In MHs
                c += 1
                ' One numbered @Holiday_ID parameter per holiday; a site with several listed
                ' holidays joins once per holiday, but each status row is still only set to 1.
                cmd2.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Holiday_ID{0}", c), Enums.DbDataType.UniqueIdentifier, 16, id.ID))
                ids &= String.Format(" @Holiday_ID{0},", c)
            Next
            ids = ids.Remove(ids.Length - 1, 1)
            cmd2.CommandText = String.Format(sql, ids)
            cmd2.ExecuteNonQuery()

        End Using
    End Sub

End Class
End Namespace
