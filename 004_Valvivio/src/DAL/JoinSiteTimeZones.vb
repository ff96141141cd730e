Imports System.Collections.ObjectModel
Imports System.Data.Common

Namespace DAL

    Friend Class JoinSiteTimeZones
        Protected Shared tableName As String = "SiteTimeZones"
        Private Shared table As DataTable
        ''' <summary>
        ''' Field initializers run before the shared constructor body, so the adapter exists before
        ''' the table is built.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateSiteTimeZonesDataAdapter()
        Public Shared Event SiteTimeZonesChanged(ByVal e As System.Data.DataRowChangeEventArgs)

#Region " Constructors "

        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
            ' Attached once per process, so every row change in this table reaches Row_Changed.
            AddHandler table.RowChanged, New DataRowChangeEventHandler(AddressOf Row_Changed)
        End Sub

#End Region

#Region " Table Adapter Creation "
        Private Shared Function CreateSiteTimeZonesDataAdapter() As DbDataAdapter
            ' create the table adapter
            Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter()

            ' create the 4 commands
            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)

            ' create the command Text
            selectCommand.CommandText = "SELECT * FROM SiteTimeZones WHERE Site_ID = @Site_ID ORDER BY TimeZoneNumber"
            ' Only the select command gets its own connection here. Since it is shared, Populate
            ' opens and closes it under a lock.
            selectCommand.Connection = Common.GetNewConnection()

            ' Parameters for SELECT Command
            selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = selectCommand

            ' create the insert command text
            insertCommand.CommandText = "InsertSiteTimeZones"
            insertCommand.CommandType = System.Data.CommandType.StoredProcedure

            ' Parameters for INSERT Command
            insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@TimeZoneNumber", Enums.DbDataType.Int, 4, "TimeZoneNumber", DataRowVersion.Current, False, ParameterDirection.Input))

            theAdapter.InsertCommand = insertCommand

            ' create the update command text
            updateCommand.CommandText = "UpdateSiteTimeZones"
            updateCommand.CommandType = System.Data.CommandType.StoredProcedure

            ' Parameters for UPDATE Command
            updateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update identifies the row by its original keys and RowVersion as read.
            ' TimeZoneNumber is never sent on update.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            theAdapter.UpdateCommand = updateCommand

            ' create the delete command text

            deleteCommand.CommandText = "sp_deleteTimeZoneSettingBySite"
            deleteCommand.CommandType = System.Data.CommandType.StoredProcedure
            ' Deletes get 300 seconds, the other commands 90.
            deleteCommand.CommandTimeout = 300

            ' Parameters for DELETE Command
            deleteCommand.Parameters.Add(Common.CreateParameter("@siteID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@timeZoneID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))

            theAdapter.DeleteCommand = deleteCommand
            Return theAdapter
        End Function
#End Region

#Region " Population "
        ''' <summary>
        ''' Populates the table with all the SiteTimeZones for the given Site
        ''' </summary>
        ''' <param name="siteID"></param>
        ''' <remarks></remarks>
        Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False)
            ' When offline, the cached or seeded rows are left exactly as they are.
            If Not (DbExtensions.DatabaseState.CanConnect) Then Return
            ' The schema may still be empty if the shared constructor could not reach the
            ' database. It is retried here, and the load is skipped if it still fails.
            If table.Columns.Count = 0 Then
                ' Modification to allow a complanion table that supports savechanges functionality
                If Not (Common.FillSchema(table)) Then
                    Return
                End If
            End If

            ' create a new datatable
            Dim newData As DataTable = Common.ds.Tables(tableName).Clone

            '12.18.2013 TTP 66116 - Management sometimes fails to launch after reboot if SQL server isnt fully loaded
            SyncLock theAdapter.SelectCommand
                ' The adapter and its select command are shared by every caller. Setting the
                ' parameter and filling must happen under one lock, or two sites could swap
                ' parameters.
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    ' do the populate
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' Clearing CanConnect makes later Populate and GetNumberOfSchedules calls
                    ' return at once. Exit Sub also releases the lock.
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(newData)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock


            Dim changes As System.Data.DataTable = Nothing

            If keepChanges Then
                changes = table.GetChanges()
            End If

            ' Collects this site's rows as last loaded, including rows deleted locally, so any
            ' that are missing from the fresh fetch can be reported as deletions. The three
            ' built-in time zones are excluded.
            Dim originalRows As New List(Of DataRow)(table.Select(String.Format("Site_ID='{0}' AND TimeZone_ID<>'{1}' AND TimeZone_ID<>'{2}' AND TimeZone_ID<>'{3}'", siteID, TimeZone.AllDayTimeZoneID, TimeZone.NATimeZoneID, TimeZone.AlwaysTimeZoneID), Nothing, DataViewRowState.Unchanged Or DataViewRowState.ModifiedOriginal))
            originalRows.AddRange(table.Select(String.Format("Site_ID='{0}' AND TimeZone_ID<>'{1}' AND TimeZone_ID<>'{2}' AND TimeZone_ID<>'{3}'", siteID, TimeZone.AllDayTimeZoneID, TimeZone.NATimeZoneID, TimeZone.AlwaysTimeZoneID), Nothing, DataViewRowState.Deleted))

            For Each row As DataRow In originalRows
                If row.HasVersion(DataRowVersion.Original) Then
                    ' A deleted row has no current version, so reading it with Default would
                    ' throw. Modified rows use their original keys so the lookup matches the keys
                    ' as loaded rather than as edited.
                    Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                    ' The key values are given in Site_ID, TimeZone_ID order. Nothing is returned
                    ' when the database no longer holds that pair.
                    Dim newRow As DataRow = newData.Rows.Find({row("Site_ID", version), row("TimeZone_ID", version)})
                    If newRow Is Nothing Then
                        ' The three built-in time zones never raise a delete notification, judged
                        ' on the key as originally loaded.
                        If (CType(row("TimeZone_ID", DataRowVersion.Original), Guid) <> TimeZone.NATimeZoneID) Then
                            If (CType(row("TimeZone_ID", DataRowVersion.Original), Guid) <> TimeZone.AllDayTimeZoneID) Then
                                If (CType(row("TimeZone_ID", DataRowVersion.Original), Guid) <> TimeZone.AlwaysTimeZoneID) Then
                                    RaiseEvent SiteTimeZonesChanged(New System.Data.DataRowChangeEventArgs(row, DataRowAction.Delete))
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            If changes IsNot Nothing Then
                For Each changeRow As DataRow In changes.Rows
                    If changeRow.RowState = DataRowState.Added Then
                        ' Pending added rows kept across the reload get -1, which the Create
                        ' remarks use for a number still to be assigned.
                        changeRow.Item("TimeZoneNumber") = -1
                    End If
                Next
                ' With preserveChanges True, the pending local edits win over the values just
                ' fetched.
                newData.Merge(changes, True, MissingSchemaAction.Ignore)
            End If

            SyncLock table
                ' With preserveChanges False, the fetched values overwrite the cache. Pending
                ' edits survive only when keepChanges put them into newData first.
                table.Merge(newData, False, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

#End Region

#Region " Reads "

        ''' <summary>
        ''' Gets the TimeZone settings for the given Site
        ''' </summary>
        ''' <param name="site"></param>
        ''' <remarks></remarks>
        Public Shared Function GetSiteTimeZones(ByVal site As Valvivio.Site) As IEnumerable(Of TimeZoneSettingsBySite)

            'populates the datatable with all the SiteTimeZones for the Site
            Populate(site.ID)

            ' No schema means nothing could be loaded, so the result is empty rather than a query
            ' over a column-less table.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of TimeZoneSettingsBySite)()
            End If

            ' Keeps only rows of this site and leaves out the three built-in time zones.
            Return From joinTableRow As DataRow In Common.ds.Tables(tableName).AsEnumerable() _
                 Where joinTableRow.RowState <> DataRowState.Deleted AndAlso Not (Not Equals(joinTableRow("Site_ID"), site.ID) OrElse Equals(joinTableRow("TimeZone_ID"), TimeZone.AllDayTimeZoneID) OrElse Equals(joinTableRow("TimeZone_ID"), TimeZone.NATimeZoneID) OrElse Equals(joinTableRow("TimeZone_ID"), TimeZone.AlwaysTimeZoneID)) _
              Select New TimeZoneSettingsBySite(joinTableRow, site)
        End Function

        ''' <summary>
        ''' Find is used in preference to Select whenever CanConnect = False can be used. If CanConnect = False, then we are working with only
        ''' a seed set of data which has been populated from a file rather than from the database. When CanConnect = True we call Populate and
        ''' fetch from the database.
        ''' </summary>
        ''' <param name="siteID"></param>
        ''' <param name="timeZoneID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Find(ByVal siteID As System.Guid, ByVal timeZoneID As System.Guid) As DataRow
            ' A primary-key lookup with keys in Site_ID, TimeZone_ID order. It returns Nothing
            ' when absent and never touches the database.
            Return Common.ds.Tables(tableName).Rows.Find(New Object() {siteID, timeZoneID})
        End Function

#End Region

#Region " Create a New Row "
        ''' <summary>
        ''' Create a new row
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>NOTE: once Create is called, it is sufficient to then call Save. If this SiteTimeZone
        ''' row has a SiteTimeZonesNumber of -1, Save will post the entity and this layer 
        ''' will recieve the type and call GetNext... to set the appropriate number. </remarks>
        Public Shared Function Create(ByVal siteID As Guid, ByVal timeZoneID As System.Guid, ByVal timeZoneNumber As UInteger) As DataRow

            ' The new row is detached and does not appear in the table until it is added.
            Dim r As DataRow = Common.ds.Tables(tableName).NewRow

            r("Site_ID") = siteID
            r("TimeZone_ID") = timeZoneID
            ' The UInteger goes into an Int column, so it must not exceed Int32.MaxValue.
            r("TimeZoneNumber") = timeZoneNumber


            Return r

        End Function

        ''' <summary>
        ''' TimeZoneNumber is left at the column default.
        ''' </summary>
        Public Shared Function Create(ByVal siteID As Guid, ByVal timeZoneID As System.Guid) As DataRow

            Dim r As DataRow = Common.ds.Tables(tableName).NewRow

            r("Site_ID") = siteID
            r("TimeZone_ID") = timeZoneID


            Return r

        End Function


#End Region

#Region " Delete "
        ''' <summary>
        ''' Delete the given row
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub
#End Region

#Region " Save "
        ''' <summary>
        ''' Save the given row
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        Public Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Save an array of rows
        ''' </summary>
        ''' <param name="rowsToSave"></param>
        ''' <remarks></remarks>
        Public Shared Sub Save(ByVal rowsToSave() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rowsToSave, theAdapter, transaction)
        End Sub


#End Region

#Region " Adding rows from Serialization "
        ''' <summary>
        ''' Add the given row to the tableName table if it doesn't already exist.
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        Public Shared Sub Add(ByVal row As DataRow)
            ' Rows.Add throws for a row already attached to a table. A row whose key is already
            ' present is skipped silently.
            Dim isDetached As Boolean = (row.RowState = DataRowState.Detached)
            Dim contains As Boolean = Common.ds.Tables(tableName).Rows.Contains(New Object() {row("Site_ID"), row("TimeZone_ID")})
            If isDetached And Not (contains) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub
#End Region

#Region " Accept Changes "
        ''' <summary>
        ''' Accept changes made to the given row
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' Accept changes to the rows
        ''' </summary>
        ''' <param name="rows"></param>
        ''' <remarks></remarks>
        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub
#End Region


#Region " GetReferences "
        ''' <summary>
        ''' Function used to get references to the Time Zone Entity. If an ObservableCollection of String names is returned that has a count then references exist. Otherwise, the Entity is not referenced and can be safely deleted using Sitetimezones.Delete()
        ''' </summary>
        ''' <param name="timeZoneID"> The id of the timezone entity being checked for references.</param>
        ''' <param name="siteID"> The id of the site.</param>
        ''' <returns> An ObservableCollection(Of String) of Entitys that reference the timezone.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetReferences(ByVal timeZoneID As Guid, ByVal siteID As Guid) As ObservableCollection(Of String)

            Dim myTimeZoneReferences As New ObservableCollection(Of String)
            Using myConn As DbConnection = Common.GetNewConnection
                Try
                    ' On a failed open the collection comes back empty and CanConnect is cleared.
                    myConn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return myTimeZoneReferences
                End Try
                Dim myReferences As String = String.Empty
                Using myCmd As DbCommand = Common.GetNewCommand(90)
                    myCmd.CommandText = "sp_getTimeZoneReferences"
                    myCmd.Connection = myConn
                    myCmd.CommandType = CommandType.StoredProcedure
                    myCmd.Parameters.Add(Common.CreateParameterWithValue("@tzID", Enums.DbDataType.UniqueIdentifier, 16, timeZoneID))
                    myCmd.Parameters.Add(Common.CreateParameter("@retVal", Enums.DbDataType.NVarChar, 2000))
                    myCmd.Parameters("@retVal").Direction = ParameterDirection.Output
                    Dim rows = myCmd.ExecuteNonQuery()
                    If Not (IsDBNull(myCmd.Parameters("@retVal").Value)) Then
                        myReferences = CStr(myCmd.Parameters("@retVal").Value)
                    End If
                    If Not (String.IsNullOrEmpty(myReferences)) Then
                        Dim parsedReferences As String()
                        ' The procedure returns comma-separated names. Each maps to the resource
                        ' key name & "_s", except DualCustody, which uses its own key. Empty
                        ' entries are skipped. Example: "A,,DualCustody" gives GetResource("A_s")
                        ' and GetResource("DualCustody").
                        parsedReferences = myReferences.Split(","c)
                        Dim parsedItem As String
                        For Each parsedItem In parsedReferences
                            If Not (String.IsNullOrEmpty(parsedItem) OrElse parsedItem = "DualCustody") Then
                                myTimeZoneReferences.Add(Utils.GetResource((parsedItem & "_s")))
                            Else
                                If parsedItem = "DualCustody" Then myTimeZoneReferences.Add(Utils.GetResource(parsedItem))
                            End If
                        Next
                    End If

                End Using
            End Using

            Return myTimeZoneReferences

        End Function
#End Region

#Region " GetNumberOfSchedules "
        ''' <summary>
        ''' Function used to get number of non deleted schedules in the given Site.
        ''' </summary>
        ''' <param name="siteID"> The id of the site.</param>
        ''' <returns> Integer value of the number of schedules that exist in the current site that are not deleted.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetNumberOfSchedules(ByVal siteID As Guid) As Integer
            If Not (DbExtensions.DatabaseState.CanConnect) Then Return 0
            Dim numberOfSchedules As Integer = 0
            Using myConn As DbConnection = Common.GetNewConnection
                Using myCmd As DbCommand = Common.GetNewCommand(90)
                    ' Counts only time zones of Type 0 joined to non-deleted schedules. A time
                    ' zone with several schedules counts once per schedule.
                    myCmd.CommandText = "Select COUNT(*) As NumberOfSchedules From SiteTimeZones Join Schedule ON SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID Join [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @SiteID AND Schedule.Deleted=0 AND [TimeZone].Type = 0"
                    myCmd.Connection = myConn
                    myCmd.Parameters.Add(Common.CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
                    Try
                        myConn.Open()
                    Catch ex As Exception
                        ' Write the exception to the Error Log
                        ErrorManagement.LogError(ex.ToString())
                        DbExtensions.DatabaseState.CanConnect = False
                        Return 0
                    End Try

                    Using myReader As DbDataReader = myCmd.ExecuteReader
                        ' COUNT(*) yields one row, so the loop keeps that single value.
                        If (myReader.HasRows) Then
                            While (myReader.Read)
                                numberOfSchedules = CInt(myReader("NumberOfSchedules"))
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return numberOfSchedules
        End Function
#End Region

#Region " GetNextTimeZoneNumber "
        Public Shared Function GetNextTimeZoneNumber(ByVal siteID As Guid, ByVal type As Enums.ScheduleTypes) As Integer


            Dim nextNumber As Integer = -1
            Dim tzNumbers As New List(Of Integer)
            Using connection As DbConnection = Common.GetNewConnection
                Using cmd As DbCommand = Common.GetNewCommand(90)
                    ' Numbers already used in this site by time zones of the same type, in
                    ' ascending order.
                    cmd.CommandText = "Select TimeZoneNumber As TimeZoneNumber From SiteTimeZones INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @SiteID AND [TimeZone].Type = @Type Order By TimeZoneNumber"
                    cmd.Connection = connection
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Type", Enums.DbDataType.Int, 4, type))

                    ' Unlike the other reads, a failed open here is not caught and propagates to
                    ' the caller.
                    connection.Open()

                    Using reader As DbDataReader = cmd.ExecuteReader
                        If (reader.HasRows) Then
                            While (reader.Read)
                                tzNumbers.Add(CType(reader.Item("TimeZoneNumber"), Integer))
                            End While
                        Else
                            ' The site has none of this type. ValvivioSchedule numbering starts at
                            ' 1, every other type at 1001.
                            If type = Enums.ScheduleTypes.ValvivioSchedule Then
                                nextNumber = 1
                            Else
                                nextNumber = 1001
                            End If
                        End If
                    End Using
                End Using
            End Using

            If tzNumbers.Count > 0 Then
                'find the next available ID
                If type = Enums.ScheduleTypes.ValvivioSchedule Then
                    ' Takes the lowest free number in 1..255, e.g. {1,2,4} gives 3. If all 255 are
                    ' taken, -1 is returned.
                    Dim i As Integer = 1
                    While i <= 255
                        If Not (tzNumbers.Contains(i)) Then
                            nextNumber = i
                            Exit While
                        Else
                            i = i + 1
                        End If
                    End While
                Else
                    ' Starts from 1002 and takes the first free number above it, e.g. {1001,1002}
                    ' gives 1003 and {1005} gives 1002. 1001 is returned only when the site has no
                    ' rows of this type.
                    nextNumber = 1001
                    Do
                        nextNumber = nextNumber + 1
                    Loop While (tzNumbers.Contains(nextNumber))
                End If
            End If

            Return nextNumber
        End Function
#End Region

#Region " Row Changed "
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            ' Forwards only rows that arrive already Unchanged (loaded by Fill or Merge), plus
            ' commits and rollbacks. Plain edits and deletes raise nothing until they are accepted
            ' or rolled back.
            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse _
               e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then RaiseEvent SiteTimeZonesChanged(e)
        End Sub
#End Region

#Region " TimeZone Setting Has Been Deleted "
        ''' <summary>
        ''' True only when the database has no row for this time zone and site. A failed connection
        ''' returns False, so the setting is then treated as still present.
        ''' </summary>
        Friend Shared Function TimeZoneSettingHasBeenDeleted(ByVal tzid As System.Guid, ByVal siteid As Guid) As Boolean

            Using conn As DbConnection = Common.GetNewConnection, cmd As DbCommand = Common.GetNewCommand( _
                "SELECT * FROM SiteTimeZones WHERE [TimeZone_ID] = @TimeZone_ID AND [Site_ID] = @Site_ID", conn, 90)
                cmd.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", tzid))
                cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteid))

                Try
                    conn.Open()
                Catch ex As Exception
                    ' Write the exception to the Error Log
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return False
                End Try

                ' Only existence matters, so a single row is requested. CloseConnection closes the
                ' connection when the reader is disposed.
                Using dbReader As DbDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                    If (Not dbReader.HasRows) Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Function
#End Region

    End Class
End Namespace
