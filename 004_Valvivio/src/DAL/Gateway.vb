' Keeps an in-memory table of gateway rows in step with the database and exposes lookups and save
' helpers over it. A shared data adapter reads gateway rows with a query and writes them back
' through stored procedures. Populate re-reads the table, drops local rows the server no longer
' has and merges in rows whose RowVersion is newer than any held locally. Shared events report
' removed rows during Populate and certain added rows of the schema table.
' DatabaseState.CanConnect is shared state: open failures clear it, and most entry points return
' early while it is False.
Imports Valvivio.Enums
Imports System.Data.Common
Imports Valvivio.DAL.Common
Imports Valvivio.DAL.DbExtensions

Namespace DAL

    Friend Class Gateway

        ''' <summary>
        ''' Raised from Populate with the local row just before it is removed, so handlers can still
        ''' read its values.
        ''' </summary>
        Public Shared Event GatewayDeleted(ByVal row As DataRow)
        ''' <summary>
        ''' Raised from Row_Changed; see there for which added rows qualify.
        ''' </summary>
        Public Shared Event GatewayAdded(ByVal row As DataRow)

        ''' <summary>
        ''' Shared field initializers run in the order written, so tableName must stay above the
        ''' table line, which passes it to CreateTableAndFillSchema.
        ''' </summary>
        Private Shared tableName As String = "Gateway"
        Private Shared theAdapter As DbDataAdapter = CreateGatewayDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Runs after all shared field initializers, so table already exists when the handlers are
        ''' attached. Row_Changed handles both the changed and deleted events, and it ignores every
        ''' action except Add.
        ''' </summary>
        Shared Sub New()
            AddHandler table.RowChanged, AddressOf Row_Changed
            AddHandler table.RowDeleted, AddressOf Row_Changed
        End Sub

        ''' <summary>
        ''' Builds the one adapter shared by Populate and Save. Its select reads only rows with
        ''' IsGateway = 1; insert and update bind each parameter to the row column of the same name.
        ''' </summary>
        Private Shared Function CreateGatewayDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = DAL.Common.GetNewDataAdapter
            'Select
            Dim selectCmd As DbCommand = GetNewCommand(90)
            ' Populate locks on this command, so concurrent fills cannot open or close its
            ' connection at the same time.
            selectCmd.CommandText = "SELECT * FROM Gateway WHERE IsGateway = 1 ORDER BY Name"
            selectCmd.Connection = DAL.Common.GetNewConnection
            adapter.SelectCommand = selectCmd

            'Insert
            Dim insertCmd As DbCommand = GetNewCommand(90)
            insertCmd.CommandText = "InsertGateway"
            insertCmd.CommandType = CommandType.StoredProcedure
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@Channels", DbDataType.Int, 4, "Channels", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@IsGateway", DbDataType.Bit, 1, "IsGateway", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@ServerName", DbDataType.NVarChar, 50, "ServerName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@ServerIP", DbDataType.NVarChar, 50, "ServerIP", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@ConnectionType", DbDataType.Int, 4, "ConnectionType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@DHCP", DbDataType.Bit, 1, "DHCP", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@IPAddress", DbDataType.NVarChar, 50, "IPAddress", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@SubnetMask", DbDataType.NVarChar, 50, "SubnetMask", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@DNSServer", DbDataType.NVarChar, 50, "DNSServer", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@DefaultGateway", DbDataType.NVarChar, 50, "DefaultGateway", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@ControllerVersion", DbDataType.NVarChar, 10, "ControllerVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(DAL.Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCmd

            'Update 
            Dim updateCmd As DbCommand = GetNewCommand(90)
            updateCmd.CommandText = "UpdateGateway"
            updateCmd.CommandType = CommandType.StoredProcedure
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@MACAddress", DbDataType.NVarChar, 50, "MACAddress", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@Channels", DbDataType.Int, 4, "Channels", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@ServerName", DbDataType.NVarChar, 50, "ServerName", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@ServerIP", DbDataType.NVarChar, 50, "ServerIP", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@ConnectionType", DbDataType.Int, 4, "ConnectionType", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@DHCP", DbDataType.Bit, 1, "DHCP", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@IsGateway", DbDataType.Bit, 1, "IsGateway", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@IPAddress", DbDataType.NVarChar, 50, "IPAddress", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@SubnetMask", DbDataType.NVarChar, 50, "SubnetMask", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@DNSServer", DbDataType.NVarChar, 50, "DNSServer", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@DefaultGateway", DbDataType.NVarChar, 50, "DefaultGateway", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@AVRBootVersion", DbDataType.NVarChar, 10, "AVRBootVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@AVRVersion", DbDataType.NVarChar, 10, "AVRVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@EmberVersion", DbDataType.NVarChar, 10, "EmberVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@ControllerVersion", DbDataType.NVarChar, 10, "ControllerVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Both original-value parameters come from the row as it was read, so the procedure
            ' still receives the stored ID and RowVersion even if the local current values differ.
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(DAL.Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            adapter.UpdateCommand = updateCmd

            'Delete
            Dim cmd As DbCommand = GetNewCommand(90)
            cmd.CommandText = "sp_deleteGateway"
            cmd.CommandType = CommandType.StoredProcedure
            ' Overrides whatever timeout GetNewCommand(90) set, giving deletes 300 seconds.
            cmd.CommandTimeout = 300
            ' Uses the Original version because a row in the Deleted state has no Current version
            ' to read.
            cmd.Parameters.Add(DAL.Common.CreateParameter("@gatewayID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = cmd

            Return adapter
        End Function


        ''' <summary>
        ''' Refreshes ds.Tables(tableName) without reloading it wholesale. It exits quietly when
        ''' CanConnect is False, when the schema cannot be filled, or when the connection fails to
        ''' open. A failure inside Fill is not caught and propagates after the connection is closed.
        ''' </summary>
        Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            If Not DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then Exit Sub
            End If
            '******************************************   
            ' this section gathers new / deleted records
            '******************************************   
            'Keeps track of changes to the dataTable
            Dim freshDataTable As DataTable = DAL.Common.ds.Tables(tableName).Clone

            'Populates the freshDataTable with current data 
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' Setting CanConnect to False makes later calls to Populate, IsAssigned and
                    ' similar methods return at once.
                    ErrorManagement.LogError(ex.ToString)
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(freshDataTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Creates an enumerator of every object of the same type that isn't DELETED.   
            Dim efm = From r In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted

            ' efm is a deferred query, so ToArray takes a snapshot; removing rows while
            ' enumerating the live collection would throw. Added rows are kept because they are
            ' local inserts the server has not seen yet.
            For Each r As DataRow In efm.ToArray
                If freshDataTable.Rows.Find(r("ID")) Is Nothing And r.RowState <> DataRowState.Added Then
                    RaiseEvent GatewayDeleted(r)
                    SyncLock ds.Tables(tableName)
                        ' Rows.Remove discards the row outright rather than marking it Deleted, so
                        ' a later Save issues no delete for it.
                        ds.Tables(tableName).Rows.Remove(r)
                    End SyncLock
                End If
            Next

            ' efm is evaluated again here, after the removals, so the maximum covers only rows
            ' still held locally. If that maximum is 500, a fresh row with RowVersion 501 is
            ' merged and one with 500 is skipped.
            Dim RV As Long = Common.GetMaxRowVersion(efm)
            Dim rowsToMerge As List(Of DataRow) = (From r As DataRow In freshDataTable Where TimestampOperators.Compare(r.Item("RowVersion"), RV) > 0).ToList
            Dim rowsToMergeWithKeepChanges As DataTable
            Dim rowsToMergeWithOutKeepChanges As DataTable

            rowsToMergeWithOutKeepChanges = ds.Tables(tableName).Clone
            rowsToMergeWithKeepChanges = ds.Tables(tableName).Clone

            ' Iterating a copy lets rowsToMerge shrink inside the loop. A row with no local
            ' counterpart is always added outright. An existing row goes to the keep table only
            ' when KeepChanges is set and the local row is Unchanged; every other existing row
            ' goes to the other table.
            For Each rtm As DataRow In rowsToMerge.ToArray
                Dim ID As Object = rtm.Item("ID")
                Dim dr As DataRow = efm.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), ID))
                If dr Is Nothing Then
                    rowsToMergeWithOutKeepChanges.ImportRow(rtm)
                    rowsToMerge.Remove(rtm)
                ElseIf KeepChanges AndAlso dr.RowState = DataRowState.Unchanged Then
                    rowsToMergeWithKeepChanges.ImportRow(rtm)
                Else
                    rowsToMergeWithOutKeepChanges.ImportRow(rtm)
                End If
            Next
            ' The keep table is merged with preserveChanges False, so server values overwrite rows
            ' that had no local edits. The other table is merged with preserveChanges equal to
            ' KeepChanges. With KeepChanges True, edited rows keep their current values while
            ' their Original values, including RowVersion, take the server's. With KeepChanges
            ' False, server values replace local edits. Example with KeepChanges True: unchanged
            ' row A is overwritten, edited row B keeps its edits, and row C, not held locally, is
            ' added.
            SyncLock ds.Tables(tableName)
                If rowsToMergeWithKeepChanges.Rows.Count > 0 Then ds.Tables(tableName).Merge(rowsToMergeWithKeepChanges, False, MissingSchemaAction.Ignore)
                If rowsToMergeWithOutKeepChanges.Rows.Count > 0 Then ds.Tables(tableName).Merge(rowsToMergeWithOutKeepChanges, KeepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

        ''' <summary>
        ''' Refreshes first, then returns no gateways when the table still has no columns, which
        ''' means the schema could not be read.
        ''' </summary>
        Public Shared Function GetGateways() As IEnumerable(Of Valvivio.Gateway)
            Populate()
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Gateway)()
            ' This is lazy, so a new Valvivio.Gateway is built over the live table rows on every
            ' enumeration.
            Return From r As DataRow In ds.Tables(tableName) Select New Valvivio.Gateway(r)
        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' Writes go through the shared adapter, so inserts, updates and deletes use the stored
            ' procedures set up in CreateGatewayDataAdapter inside the caller's transaction.
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        ''' <summary>
        ''' Returns the first non-deleted row whose Name equals the argument exactly, or Nothing if
        ''' none does. Object.Equals never matches a DBNull name against a string.
        ''' </summary>
        Public Shared Function Find(ByVal Name As String) As DataRow
            Return (From r As DataRow In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Name"), Name)).FirstOrDefault()
        End Function

        ''' <summary>
        ''' True when at least one non-deleted EPlexDoor row references the gateway. False means
        ''' either no such row or that the database could not be reached. Errors from ExecuteReader
        ''' are not caught.
        ''' </summary>
        Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
            If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return False
            Using connection As DbConnection = DAL.Common.GetNewConnection

                Using command As DbCommand = connection.CreateCommand
                    command.CommandText = "SELECT * FROM EPlexDoor WHERE Gateway_ID = @ID AND Deleted = 0 "
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))

                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DAL.DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader
                        ' Only existence matters, so HasRows is read and no row is fetched. The
                        ' Using blocks dispose the reader, command and connection on this early
                        ' return.
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Unlike Populate and IsAssigned, it does not check CanConnect first. Any failure, whether
        ''' opening the connection or running the procedure, logs the error, sets CanConnect to
        ''' False and is rethrown to the caller.
        ''' </summary>
        Public Shared Sub UpdateDuringConfig(ByVal ID As Guid, ByVal MACAddress As String)
            Using conn As DbConnection = GetNewConnection()
                Try
                    conn.Open()
                    Using cmd As DbCommand = GetNewCommand("sp_UpdateGatewayMAC", conn, 90)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                        cmd.Parameters.Add(CreateParameterWithValue("@MACAddress", DbDataType.NVarChar, 255, MACAddress))
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Throw

                End Try
            End Using
        End Sub

        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    ' Rows added through Rows.Add have only a Current version until AcceptChanges,
                    ' so they raise nothing. Only added rows that already carry an Original
                    ' version raise GatewayAdded.
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent GatewayAdded(e.Row)
                    End If
            End Select
        End Sub
    End Class
End Namespace
