' Keeps an in-memory cache of queued panel packages in sync with the ServerPackage table, and
' queues new packages either one row at a time or in bulk with INSERT…SELECT statements. A shared
' constructor builds one data adapter and registers change handlers on the cached table, and every
' later call relies on both. PanelPackagesPopulate refreshes one panel's slice of the cache, and
' GetPanelPackages reads that slice back under a lock. Single rows go through a fixed sequence:
' add to the cache, save inside a transaction, commit, then accept changes and raise PackageAdded.
' The bulk methods write only to the database inside the caller's transaction, so their rows reach
' the cache on the next populate.
Imports System.Data.Common
Imports EPLEXKnownObjects.KnownPacket
Imports GenericToolBox
Imports Valvivio.DAL.Common

Namespace DAL
    Friend Class ServerPackage


#Region "Constants"

        ''' <summary>
        ''' One adapter shared by every caller; PanelPackagesPopulate locks its select command
        ''' because the parameter values and the connection are reused between calls.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "ServerPackage"


        ''' <summary>
        ''' Used mainly to check that the schema is loaded; methods that find no columns try
        ''' FillSchema again and bail out if it fails.
        ''' </summary>
        Private Shared table As DataTable
        
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Runs once before first use of the class, so the adapter, schema and event wiring exist
        ''' before any public method touches the cache.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateServerPackageDataAdapter()
            table = CreateTableAndFillSchema(tableName)

            ' RowChanged and RowDeleted share a single handler, which tells them apart by
            ' e.Action.
            AddHandler Common.ds.Tables(tableName).RowChanged, AddressOf Row_Changed
            AddHandler Common.ds.Tables(tableName).RowDeleted, AddressOf Row_Changed

        End Sub

        ''' <summary>
        ''' Builds the adapter used for loading, inserting, updating and deleting rows; the
        ''' parameter source columns tie each command to the cached table's column names.
        ''' </summary>
        Private Shared Function CreateServerPackageDataAdapter() As DbDataAdapter
            Dim serverpackageAdapter As DbDataAdapter = GetNewDataAdapter()
            'Select
            Dim selectCmd As DbCommand = GetNewCommand(90)
            'Insert
            Dim insertCmd As DbCommand = GetNewCommand(90)
            'Update
            Dim updateCmd As DbCommand = GetNewCommand(90)
            'Delete
            Dim deleteCmd As DbCommand = GetNewCommand(90)

            ' NOLOCK lets this read see uncommitted rows. Results are sorted by ascending
            ' Priority, then newest DateCreated first, which sets the order in which packages
            ' enter the refreshed table.
            selectCmd.CommandText = "SELECT * FROM ServerPackage WITH (NOLOCK) " &
                                    "WHERE Panel_ID = @Panel_ID AND (Status = 1 OR Status = 30 OR (Status = 20 AND DateCompleted > @DateCompleted))" &
                                    " ORDER BY [Priority], DateCreated DESC"
            
            ' The select command owns its own connection, which PanelPackagesPopulate opens and
            ' closes explicitly around each Fill.
            selectCmd.Connection = GetNewConnection()
            selectCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            selectCmd.Parameters.Add(CreateParameter("@DateCompleted", Enums.DbDataType.DateTime, 8, "DateCompleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The query keeps rows with Status 1 or 30, plus rows with Status 20 whose
            ' DateCompleted is later than the @DateCompleted cutoff.
            serverpackageAdapter.SelectCommand = selectCmd


            ' The insert passes Priority, but the update below has no Priority parameter, so
            ' editing a cached row never changes its stored priority.
            insertCmd.CommandText = "InsertServerPackage"
            insertCmd.CommandType = CommandType.StoredProcedure
            insertCmd.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@AccessType_ID", Enums.DbDataType.UniqueIdentifier, 16, "AccessType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Status", Enums.DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@DateCreated", Enums.DbDataType.DateTime, 8, "DateCreated", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@DateCompleted", Enums.DbDataType.DateTime, 8, "DateCompleted", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Package", Enums.DbDataType.NVarChar, 4000, "Package", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@RequestedAction", Enums.DbDataType.Int, 4, "RequestedAction", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@PackageError", Enums.DbDataType.NVarChar, 255, "PackageError", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@MemoryLocation", Enums.DbDataType.NVarChar, 40, "MemoryLocation", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@MemoryBank", Enums.DbDataType.Int, 4, "MemoryBank", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Answer", Enums.DbDataType.NVarChar, 500, "Answer", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@MemoryAmount", Enums.DbDataType.Int, 4, "MemoryAmount", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Priority", Enums.DbDataType.Int, 4, "Priority", DataRowVersion.Current, False, ParameterDirection.Input))
            serverpackageAdapter.InsertCommand = insertCmd


            updateCmd.CommandText = "UpdateServerPackage"
            updateCmd.CommandType = CommandType.StoredProcedure
            updateCmd.Connection = GetNewConnection()
            updateCmd.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@AccessType_ID", Enums.DbDataType.UniqueIdentifier, 16, "AccessType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Status", Enums.DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@DateCreated", Enums.DbDataType.DateTime, 8, "DateCreated", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@DateCompleted", Enums.DbDataType.DateTime, 8, "DateCompleted", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Package", Enums.DbDataType.NVarChar, 4000, "Package", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@RequestedAction", Enums.DbDataType.Int, 4, "RequestedAction", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@PackageError", Enums.DbDataType.NVarChar, 255, "PackageError", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@MemoryLocation", Enums.DbDataType.NVarChar, 40, "MemoryLocation", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@MemoryBank", Enums.DbDataType.Int, 4, "MemoryBank", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Answer", Enums.DbDataType.NVarChar, 500, "Answer", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@MemoryAmount", Enums.DbDataType.Int, 4, "MemoryAmount", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Binds to the Original version of ID, so the stored procedure targets the row as it
            ' was loaded even if ID was changed in memory.
            updateCmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            serverpackageAdapter.UpdateCommand = updateCmd


            ' Optimistic concurrency: the delete matches only while RowVersion still equals the
            ' loaded value. If another writer changed the row, no rows are affected and the
            ' adapter reports a concurrency error.
            deleteCmd.CommandText = "DELETE FROM ServerPackage WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            deleteCmd.Connection = GetNewConnection()
            deleteCmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCmd.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            serverpackageAdapter.DeleteCommand = deleteCmd

            Return serverpackageAdapter
        End Function


#End Region

#Region "Methods"
#Region "Database methods"

        ''' <summary>
        ''' Replaces the cached rows for one panel with a fresh query result, and returns False when
        ''' the database is marked unreachable, the schema can't be loaded, or the connect or fill
        ''' fails. KeepChanges is not read anywhere here.
        ''' </summary>
        Public Shared Function PanelPackagesPopulate(ByVal PanelID As Guid, Optional ByVal KeepChanges As Boolean = False) As Boolean
            If Not DatabaseState.CanConnect Then Return False

            ' Schema is loaded lazily. An empty column list means earlier loading failed, so
            ' loading is retried here before any fill.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False

            ' Filling a clone keeps the shared cache untouched while the query runs, and the clone
            ' keeps the cache's columns and key.
            Dim newTable As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                With theAdapter.SelectCommand
                    .Parameters("@Panel_ID").Value = PanelID
                    ' The completion cutoff is five minutes before now, in UTC. At 12:00:00 UTC it
                    ' is "11:55:00" that day, so a row with Status 20 completed at 11:57 is kept
                    ' and one completed at 11:50 drops out of the result.
                    .Parameters("@DateCompleted").Value = Format(Date.UtcNow.AddMinutes(-5), "yyyy-MM-dd HH:mm:ss")
                End With
                Try
                    ' A failed open marks the whole database unreachable, which short-circuits
                    ' every later call that checks CanConnect until something resets it.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Try
                    ' A fill failure is only logged. The Finally still closes the connection, and
                    ' the cache is left as it was.
                    theAdapter.Fill(newTable)
                Catch ex As Exception
                    LogError(ex.ToString)
                    Return False
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try

            End SyncLock
            ' Locks the cached table for both the pruning and the merge, so GetPanelPackages never
            ' sees a half-updated slice.
            SyncLock ds.Tables(tableName)
            ' ToArray below snapshots these rows first, because removing rows while the query is
            ' still enumerating the table would break the loop.
            Dim notDeletedRows = From row In ds.Tables(tableName) Where Object.Equals(row("Panel_ID"), PanelID)

            For Each row In notDeletedRows.ToArray
                ' Rows.Find looks up by primary key, using the key Clone copied from the cached
                ' table. A cached row for this panel that the query no longer returns (for example
                ' Status 10, or Status 20 completed too long ago) gets removed.
                Dim foundRows = newTable.Rows.Find(row("ID"))

                If foundRows Is Nothing Then ds.Tables(tableName).Rows.Remove(row)
            Next

                ' With preserveChanges False, values from the database overwrite matching cached
                ' rows, and rows not yet cached are added.
                ds.Tables(tableName).Merge(newTable, False)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Queues one package for a panel and saves it at once. When the database is unreachable it
        ''' returns silently. When the save fails it removes the row from the cache and throws a
        ''' wrapped error.
        ''' </summary>
        Public Shared Sub NewPackage(ByVal Site As Guid, ByVal Panel As Guid, ByVal Type As Integer, ByVal AccessType_ID As Guid, ByVal Package As String, ByVal RequestedAction As Integer, ByVal MemoryLocation As String, ByVal MemoryBank As Integer, ByVal Amount As Integer, Optional ByVal Answer As String = Nothing, Optional ByVal Priority As Enums.PackagePriority = Enums.PackagePriority.Normal)
            If Not DatabaseState.CanConnect Then Return

            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

            Dim row As DataRow = CreateRow(tableName)
            row("Site_ID") = Site.ToString
            row("Panel_ID") = Panel.ToString
            row("Type") = Type
            ' An empty Guid is stored as DBNull rather than as an all-zero identifier.
            row("AccessType_ID") = If(Object.Equals(AccessType_ID, Guid.Empty), DBNull.Value, AccessType_ID.ToString)
            row("Package") = Package
            ' New packages start at Status 1, one of the values PanelPackagesPopulate reloads, so
            ' they stay in the cache across refreshes.
            row("Status") = 1
            row("DateCreated") = Utils.ConvertDateToUTCDate(Date.Now)
            row("RequestedAction") = RequestedAction
            row("MemoryLocation") = MemoryLocation
            row("MemoryBank") = MemoryBank
            row("Answer") = Answer
            row("MemoryAmount") = Amount
            row("Priority") = Priority
            ' The row enters the cache before the connection is tried. Each failure path below
            ' must therefore reject it, which drops a row still in Added state from the table.
            AddRow(row, tableName, False)

            Using conn = GetNewConnection()
                Try
                    conn.Open()
                Catch ex As Exception
                    LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    DatabaseState.CanConnect = False
                    row.RejectChanges()
                End Try
                ' Reached after a failed open. The row has already been rejected and the failure
                ' logged, so the method just returns without raising anything.
                If conn.State <> ConnectionState.Open Then Exit Sub

                Using trans = conn.BeginTransaction
                    Try
                        Common.Save(row, theAdapter, trans)
                        ' Commit comes before AcceptChanges so the cached row stays in Added
                        ' state, and can still be rejected, unless the database write really
                        ' succeeded.
                        trans.Commit()
                        Common.AcceptChanges(row)
                        ' PackageAdded is raised explicitly here. Row_Changed skips rows without
                        ' an Original version, which is the case for a row that was still Added
                        ' when it entered the table.
                        RaiseEvent PackageAdded(row)
                    Catch ex As Exception
                        LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        trans.Rollback()
                        row.RejectChanges()
                        ' After logging, rollback and reject, the caller receives a localized
                        ' message with the original exception kept as the inner exception.
                        Throw New Exception(Utils.GetResource("CouldNotCreateCommsPackage"), ex)
                    End Try
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds the same row as NewPackage but neither caches nor saves it. The declaration names
        ''' no return type, so the DataRow comes back as Object. Callers are expected to follow with
        ''' Add, Save in a transaction, then AcceptChanges after commit, as NewPackage does.
        ''' </summary>
        Public Shared Function NewPackageRow(ByVal Site As Guid, ByVal Panel As Guid, ByVal Type As Integer, ByVal AccessType_ID As Guid, ByVal Package As String, ByVal RequestedAction As Integer, ByVal MemoryLocation As String, ByVal MemoryBank As Integer, ByVal Amount As Integer, Optional ByVal Answer As String = Nothing, Optional ByVal Priority As Enums.PackagePriority = Enums.PackagePriority.Normal)
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

            Dim row As DataRow = CreateRow(tableName)
            row("Site_ID") = Site.ToString
            row("Panel_ID") = Panel.ToString
            row("Type") = Type
            row("AccessType_ID") = If(Object.Equals(AccessType_ID, Guid.Empty), DBNull.Value, AccessType_ID.ToString)
            row("Package") = Package
            row("Status") = 1
            row("DateCreated") = Utils.ConvertDateToUTCDate(Date.Now)
            row("RequestedAction") = RequestedAction
            row("MemoryLocation") = MemoryLocation
            row("MemoryBank") = MemoryBank
            row("Answer") = Answer
            row("MemoryAmount") = Amount
            row("Priority") = Priority
            Return row

        End Function

        ''' <summary>
        ''' Rows are not removed: every package for the panel gets Status 10. PanelPackagesPopulate
        ''' never selects that status, so the next refresh prunes them from the cache. The cache is
        ''' not touched here.
        ''' </summary>
        Public Shared Sub DeleteServerPackages(ByVal Panel_ID As System.Guid)
            If Not DatabaseState.CanConnect Then Exit Sub

            Dim sqlText As String
            sqlText = "UPDATE ServerPackage SET Status = 10 WHERE Panel_ID = @Panel_ID"

            Using conn As DbConnection = GetNewConnection()
                Using command As DbCommand = GetNewCommand(sqlText, conn, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", Panel_ID))
                    Try
                        conn.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        ' Only a failed open is caught. Errors from ExecuteNonQuery reach the
                        ' caller.
                        Exit Sub
                    End Try
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' Returns a collection of packages pending to be downloaded to a panel.
        ''' </summary>
        Public Shared Function GetPanelPackages(panelID As Guid) As IEnumerable(Of PendingPackage)
            ' The refresh result is ignored, so after a failed refresh the method still returns
            ' whatever the cache already holds for the panel.
            PanelPackagesPopulate(panelID)
            ' Without schema there are no columns to filter on, so an empty sequence comes back
            ' instead of an error.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of PendingPackage)
            ' The cached table is read into a list under its lock before this returns.
            SyncLock ds.Tables(tableName)
                Return (From row In ds.Tables(tableName).Rows
                       Where Object.Equals(row("Panel_ID"), panelID) Select New PendingPackage(row)).ToList
            End SyncLock
        End Function


        ''' <summary>
        ''' Saves through the shared adapter inside the caller's transaction. The caller commits and
        ''' then calls AcceptChanges.
        ''' </summary>
        Public Shared Shadows Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Puts a row, such as one from NewPackageRow, into the cached table before it is saved.
        ''' </summary>
        Public Shared Shadows Sub Add(ByVal row As System.Data.DataRow)
            AddRow(row, tableName, False)
        End Sub

        ''' <summary>
        ''' Call only after the transaction commits. It marks the row Unchanged and notifies
        ''' PackageAdded listeners, matching the tail of NewPackage.
        ''' </summary>
        Public Shared Shadows Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
            RaiseEvent PackageAdded(row)
        End Sub

        Public Shared Event PackageAdded(ByVal row As DataRow)
        Public Shared Event PackageDeleted(ByVal row As DataRow)

        ''' <summary>
        ''' Handles both RowChanged and RowDeleted on the cached table. Additions raise PackageAdded
        ''' only when the row already has an Original version. Rows added in Added state have none
        ''' and are announced by NewPackage or AcceptChanges instead.
        ''' </summary>
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent PackageAdded(e.Row)
                Case DataRowAction.Delete
                    RaiseEvent PackageDeleted(e.Row)
            End Select
        End Sub

        Public Shared Shadows Sub RejectChanges(ByVal row As DataRow)
            ' Only rows with pending edits are rolled back. Detached and Unchanged rows are left
            ' as they are. Or evaluates both sides, which is harmless here because both are plain
            ' state checks.
            If Not (row.RowState = DataRowState.Detached Or row.RowState = DataRowState.Unchanged) Then row.RejectChanges()
        End Sub

        ''' <summary>
        ''' Queues one package per pair of the person's credential and qualifying panel, on every
        ''' site where that credential has settings. Two credentials, each configured on a site with
        ''' three qualifying panels, give six rows.
        ''' </summary>
        Public Shared Sub PersonDeleteCredentialPackages(person As Valvivio.Person, transaction As DbTransaction)
            Dim sqlCmd As DbCommand = transaction.Connection.CreateCommand
            ' Package is the literal 'D', MemoryLocation holds the credential ID, and Priority is
            ' omitted, so it takes the column's database default. Panels must be undeleted, have a
            ' DeviceStatus other than 1, and have a Type in the listed set.
            sqlCmd.CommandText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                                 "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, 'D', 49, Null, csbs.Credential_ID, 0, Null, 0 " &
                                 "From PersonCredentials pc " &
                                 "Join CredentialSettingsBySite csbs ON csbs.Credential_ID = pc.Credential_ID " &
                                 "Join Panel p On csbs.Site_ID = p.Site_ID " &
                                 "Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                                 "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND pc.Person_ID = @Person_ID; "

            sqlCmd.Parameters.Add(CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", person.ID))
            sqlCmd.Transaction = transaction
            ' Runs in the caller's transaction and never touches the cache. The rows appear in
            ' memory only after a commit and a later PanelPackagesPopulate.
            sqlCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Same as the person variant but for a single credential across all its sites. The package
        ''' text comes from UpdateType.
        ''' </summary>
        Public Shared Sub CredentialPackages(cred As Valvivio.Credential, transaction As DbTransaction, UpdateType As String)
            Dim sqlCmd As DbCommand = transaction.Connection.CreateCommand
            sqlCmd.CommandText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                                 "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, @UpdateType, 49, Null, csbs.Credential_ID, 0, Null, 0 " &
                                 "From CredentialSettingsBySite csbs " &
                                 "Join Panel p On csbs.Site_ID = p.Site_ID " &
                                 "Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                                 "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND csbs.Credential_ID = @Credential_ID "

            sqlCmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", cred.ID))
            ' A Nothing UpdateType becomes an empty string, so the parameter always has a value.
            sqlCmd.Parameters.Add(CreateParameterWithValue("@UpdateType", Enums.DbDataType.NVarChar, 4000, "Package", If(UpdateType, String.Empty)))
            sqlCmd.Transaction = transaction
            sqlCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Builds, but does not store, one package row per qualifying panel on the given site. It
        ''' doesn't check whether the credential has settings there. Returns Nothing if the
        ''' connection can't be opened.
        ''' </summary>
        Public Shared Function CredentialPackages(cred As Valvivio.Credential, s As Valvivio.Site, UpdateType As String) As IEnumerable(Of System.Data.DataRow)
            Dim SelectSql As String
            Dim CommandTimeout = 90

            ' Get dataTable with new command
            Dim dt As New DataTable

            ' Priority 1 is selected explicitly here, unlike the INSERT variants. The column order
            ' must match the cached table's, because values are copied by position below.
            SelectSql = "Select NEWID() AS ID, p.Site_ID AS Site_ID, p.ID AS Panel_ID, Null AS [Type], Null AS AccessType_ID, 1 AS Status, GETUTCDATE() AS DateCreated, Null AS DateCompleted, @UpdateType AS Package, 49 AS RequestedAction, Null AS PackageError, @Credential_ID AS MemoryLocation, 0 AS MemoryBank, Null AS Answer, 0 AS MemoryAmount, 1 AS Priority " &
                        "From Panel p INNER JOIN DeviceStatus ds ON ds.Device_ID = p.ID " &
                        "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND p.Site_ID = @Site_ID "

            Using Conn As DbConnection = GetNewConnection(True)
                If Not OpenConnection(Conn) Then Return Nothing

                Using Comm As DbCommand = GetNewCommand(SelectSql, Conn, CommandTimeout)
                    Comm.Parameters.Add(CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, cred.ID))
                    Comm.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, s.ID))
                    Comm.Parameters.Add(CreateParameterWithValue("@UpdateType", Enums.DbDataType.NVarChar, 4000, If(UpdateType, String.Empty)))
                    ' Get server package rows

                    Using theAdapter As DbDataAdapter = GetNewDataAdapter(Comm, CommandTimeout)

                        ' Get resulting packages
                        theAdapter.Fill(dt)
                    End Using
                End Using
            End Using
            ' The projection is lazy. Each enumeration creates fresh rows from the cached table's
            ' schema, although the IDs stay the same because NEWID was evaluated once during the
            ' fill.
            Return dt.Select().Select(Function(x)
                                          Dim newRow As DataRow = CreateRow(tableName)
                                          ' ItemArray assigns by position, so the SELECT column
                                          ' order decides which cached column each value lands in.
                                          newRow.ItemArray = x.ItemArray
                                          Return newRow
                                      End Function)
        End Function

        ''' <summary>
        ''' Like CredentialPackages with a transaction, but covers every credential the person
        ''' holds, adding one row per credential and qualifying panel on each site where that
        ''' credential has settings.
        ''' </summary>
        Public Shared Sub UpdateAllPersonCredentialPackages(personID As Guid, transaction As DbTransaction, UpdateType As String)
            Dim sqlCmd As DbCommand = transaction.Connection.CreateCommand
            sqlCmd.CommandText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                                 "Select NEWID(), csbs.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, @UpdateType, 49, Null, csbs.Credential_ID, 0, Null, 0 " &
                                 "From CredentialSettingsBySite csbs " &
                                 "Join Panel p On csbs.Site_ID = p.Site_ID " &
                                 "Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                                 "Join PersonCredentials pc ON csbs.Credential_ID = pc.Credential_ID " &
                                 "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND pc.Person_ID = @Person_ID "

            sqlCmd.Parameters.Add(CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", personID))
            sqlCmd.Parameters.Add(CreateParameterWithValue("@UpdateType", Enums.DbDataType.NVarChar, 4000, "Package", If(UpdateType, String.Empty)))
            sqlCmd.Transaction = transaction
            sqlCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Creates a Full Update package for sites that have credentials defined in the list
        ''' </summary>
        ''' <param name="credentialIDs">A list of credentials</param>
        ''' <param name="transaction">A System.Data.Common.DbTransaction object to use for the operation</param>
        Public Shared Sub CredentialBulkUpdateFullUpload(credentialIDs As System.Collections.Generic.List(Of System.Guid), transaction As DbTransaction)
            Dim sqlCmd As DbCommand = transaction.Connection.CreateCommand

            Dim sb As New System.Text.StringBuilder
            ' The IDs go into a session-scoped temp table so the final INSERT can join against
            ' them. The table is dropped at the end of the batch.
            sb.Append("Create Table #credentialIDs(id uniqueidentifier not null ); ")
            For Each el In credentialIDs
                ' Guid.ToString produces the hyphenated form, which SQL Server accepts as a
                ' uniqueidentifier literal.
                sb.Append(String.Format("Insert Into #credentialIDs (id) Values('{0}'); ", el.ToString))
            Next

            Dim sqlText As String
            ' DISTINCT over sites means each panel gets one row, however many listed credentials
            ' share its site. Credentials A and B both on a site with four panels yield four rows,
            ' not eight. An empty list inserts nothing.
            sqlText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                      "Select NEWID(), p.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, Null, 48, Null, 0, 0, Null, 0 " &
                      "FROM Panel p Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                      "WHERE p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND p.Site_ID IN (SELECT DISTINCT csbs.Site_ID FROM CredentialSettingsBySite csbs Join #credentialIDs on #credentialIDs.ID = csbs.Credential_ID) ;  "

            sb.Append(sqlText)
            sb.Append("Drop Table #credentialIDs;")
            sqlCmd.CommandText = sb.ToString


            sqlCmd.Transaction = transaction
            ' One round trip runs the create, the ID inserts, the package insert and the drop in
            ' order.
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Dispose()
            sqlCmd = Nothing
        End Sub

        ''' <summary>
        ''' Creates a Full Update package for person ids in the personIDs list.
        ''' </summary>
        Public Shared Sub PersonBulkUpdateFullUpload(personIDs As System.Collections.Generic.List(Of System.Guid), transaction As DbTransaction)
            Dim sqlCmd As DbCommand = transaction.Connection.CreateCommand

            Dim sb As New System.Text.StringBuilder
            sb.Append("Create Table #personIDs(id uniqueidentifier not null ); ")
            For Each el In personIDs
                sb.Append(String.Format("Insert Into #personIDs (id) Values('{0}'); ", el.ToString))
            Next
            Dim sqlText As String
            sqlText = "Insert Into ServerPackage (ID, Site_ID, Panel_ID, [Type], AccessType_ID, Status, DateCreated, DateCompleted, Package, RequestedAction, PackageError, MemoryLocation, MemoryBank, Answer, MemoryAmount) " &
                      "Select NEWID(), p.Site_ID, p.ID, Null, Null, 1, GETUTCDATE(), Null, Null, 48, Null, 0, 0, Null, 0 " &
                      "From Panel p Join DeviceStatus ds ON ds.Device_ID = p.ID " &
                      "Where p.Deleted = 0 AND ds.Status <> 1 AND p.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND p.Site_ID IN (SELECT DISTINCT csbs.Site_ID From CredentialSettingsBySite csbs Join PersonCredentials pc On pc.Credential_ID = csbs.Credential_ID Join #personIDs on #personIDs.ID = pc.Person_ID);"


            sb.Append(sqlText)
            sb.Append("Drop Table #personIDs;")
            sqlCmd.CommandText = sb.ToString

            sqlCmd.Transaction = transaction
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Dispose()
            sqlCmd = Nothing
        End Sub

        ''' <summary>
        ''' Checks the database directly, not the cache, for a Status 1 package on this panel with
        ''' the given action. Returns False when the database is marked unreachable or the open
        ''' fails.
        ''' </summary>
        Public Shared Function IsAlreadyPending(p As Global.Valvivio.Panel, Action As Integer) As Boolean
            Dim toReturn As Boolean = False
            If Not DatabaseState.CanConnect Then Exit Function
            Using conn = GetNewConnection()
                ' NOLOCK means an uncommitted insert from another transaction can already count as
                ' pending.
                Using cmd = GetNewCommand("SELECT TOP 1 RequestedAction FROM ServerPackage WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND RequestedAction = @RequestedAction AND Status = 1", conn, 90)
                    cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", p.ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@RequestedAction", Enums.DbDataType.Int, 4, "RequestedAction", Action))
                    Try
                        conn.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Function
                    End Try
                    Using reader = cmd.ExecuteReader
                        ' TOP 1 plus HasRows makes this an existence test. No column value is
                        ' read.
                        If reader.HasRows Then toReturn = True
                    End Using
                End Using
            End Using
            Return toReturn
        End Function


#End Region

    End Class
End Namespace
