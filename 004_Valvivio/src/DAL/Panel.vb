' Keeps a shared in-memory Panel table in step with the database Panel table, and answers one-off
' questions about panels straight from the database. One shared data adapter is built once when
' the class initialises. It carries a site-scoped select, the InsertPanel and UpdatePanel
' procedures and the sp_deletePanel procedure, and Save and Delete route rows through it.
' Populate, RefreshBankPanels and RefreshPanel each fill an empty clone of the table from the
' server, raise PanelDeletedFromDatabase for cached panels the server drops or flags, merge the
' server rows with any pending local edits, then raise PanelAddedFromDatabase for rows new to the
' cache. The guarded query and refresh methods skip the database while DatabaseState.CanConnect is
' False, and where a connection fails to open they log it and set that flag to False.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Panel
    ''' <summary>
    ''' Raised with the cached row, after a merge, for each server row whose ID was not in the cache
    ''' before the refresh began.
    ''' </summary>
    Public Shared Event PanelAddedFromDatabase(ByVal sender As DataRow)
    ''' <summary>
    ''' Raised with a panel ID when a refresh finds a cached panel that the server has flagged
    ''' Deleted or no longer returns for the requested scope.
    ''' </summary>
    Public Shared Event PanelDeletedFromDatabase(ByVal sender As Guid)

    ''' <summary>
    ''' Used both as the key into ds.Tables and as the table name handed to the Common helpers, so
    ''' it must match the database table.
    ''' </summary>
    Private Const tableName As String = "Panel"
    ''' <summary>
    ''' The merge target for every refresh. A column count of zero means the schema never loaded,
    ''' and each refresh method retries FillSchema before doing anything else.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' The field initialiser runs before the body of Shared Sub New, so the adapter exists before
    ''' the table is created.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePanelDataAdapter()

    ''' <summary>
    ''' Loads the table and its schema once per application domain. If this fails, the refresh
    ''' methods notice the zero-column table later and retry.
    ''' </summary>
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Builds the adapter shared by Populate, Save and Delete. Only the select command is given a
    ''' connection here. The parameters of the insert and update commands read each value from the
    ''' Current version of the row being saved.
    ''' </summary>
    Private Shared Function CreatePanelDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        With selectCommand
            ' The @Site_ID value is set by Populate just before each Fill, while it holds a lock
            ' on this command, so one adapter can serve any site. Rows come back in Name order,
            ' including those flagged Deleted = 1.
            .CommandText = "SELECT * FROM Panel WHERE Site_ID = @Site_ID ORDER BY Name"
            .Connection = GetNewConnection()
            .Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        adapter.SelectCommand = selectCommand

        With insertCommand
            ' Every insert parameter maps to a column of the same name, so a row must carry all of
            ' these columns, including LastUpdate, LastUpdateBy and Deleted, before it is saved.
            .CommandText = "InsertPanel"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@OldPassword", DbDataType.NVarChar, 8, "OldPassword", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 8, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@RegionalTimeZone", DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsType", DbDataType.Int, 4, "CommsType", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsBaudRate", DbDataType.Int, 4, "CommsBaudRate", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsFailoverIPAddress", DbDataType.NVarChar, 50, "CommsFailoverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsIPAddress", DbDataType.NVarChar, 50, "CommsIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsLocation", DbDataType.UniqueIdentifier, 16, "CommsLocation", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsMasterPanel_ID", DbDataType.UniqueIdentifier, 16, "CommsMasterPanel_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsPort", DbDataType.Int, 4, "CommsPort", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsReceiverIPAddress", DbDataType.NVarChar, 50, "CommsReceiverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@AccountNumber", DbDataType.Int, 4, "AccountNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ReaderJumpers", DbDataType.Int, 4, "ReaderJumpers", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@IOCBComms", DbDataType.Bit, 1, "IOCBComms", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CardCountdown", DbDataType.Bit, 1, "CardCountdown", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LockdownLED", DbDataType.Bit, 1, "LockdownLED", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ReaderLED", DbDataType.Bit, 1, "ReaderLED", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ExtendedEntryRelay", DbDataType.Bit, 1, "ExtendedEntryRelay", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CardLockoutSkip", DbDataType.Bit, 1, "CardLockoutSkip", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SupervisionMode", DbDataType.Int, 4, "SupervisionMode", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

        End With
        adapter.InsertCommand = insertCommand

        With updateCommand
            ' The same Current-version columns as the insert, plus the two Original-version
            ' parameters below.
            .CommandText = "UpdatePanel"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@OldPassword", DbDataType.NVarChar, 8, "OldPassword", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 8, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@RegionalTimeZone", DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsType", DbDataType.Int, 4, "CommsType", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsBaudRate", DbDataType.Int, 4, "CommsBaudRate", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsFailoverIPAddress", DbDataType.NVarChar, 50, "CommsFailoverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsIPAddress", DbDataType.NVarChar, 50, "CommsIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsLocation", DbDataType.UniqueIdentifier, 16, "CommsLocation", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsMasterPanel_ID", DbDataType.UniqueIdentifier, 16, "CommsMasterPanel_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsPort", DbDataType.Int, 4, "CommsPort", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CommsReceiverIPAddress", DbDataType.NVarChar, 50, "CommsReceiverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@AccountNumber", DbDataType.Int, 4, "AccountNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ReaderJumpers", DbDataType.Int, 4, "ReaderJumpers", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@IOCBComms", DbDataType.Bit, 1, "IOCBComms", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CardCountdown", DbDataType.Bit, 1, "CardCountdown", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LockdownLED", DbDataType.Bit, 1, "LockdownLED", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ReaderLED", DbDataType.Bit, 1, "ReaderLED", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ExtendedEntryRelay", DbDataType.Bit, 1, "ExtendedEntryRelay", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@CardLockoutSkip", DbDataType.Bit, 1, "CardLockoutSkip", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SupervisionMode", DbDataType.Int, 4, "SupervisionMode", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

            ' These read the Original version, so the procedure receives the ID and RowVersion as
            ' they were last loaded from the server, even if the row has since been edited.
            .Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        End With
        adapter.UpdateCommand = updateCommand

        With deleteCommand
            ' The delete procedure's CommandTimeout of 300 seconds replaces whatever timeout the
            ' command was created with.
            .CommandText = "sp_deletePanel"
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 300
            ' The row parameters read the Original version because a row in the Deleted state has
            ' no Current values, and reading them would throw.
            .Parameters.Add(CreateParameter("@panelID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@panelType", DbDataType.NVarChar, 50, "Type", DataRowVersion.Original, False, ParameterDirection.Input))
            ' This parameter has no source column. Delete writes its value just before
            ' Common.DeleteRow runs.
            .Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        End With
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

#Region " Exposed Methods "
    ''' <summary>
    ''' Returns True when a non-deleted panel other than the one with the given ID already has this
    ''' serial number. Passing the panel's own ID keeps it from clashing with itself while it is
    ''' edited. For example, panel A with serial "X1" checked as (X1, A) gives False, while a new
    ''' panel with a fresh ID checked for "X1" gives True. False is also returned when the database
    ''' is unreachable.
    ''' </summary>
    Public Shared Function SerialNumberExists(ByVal serialNumber As String, ByVal ID As Guid) As Boolean
        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = connection.CreateCommand
                    ' The NOLOCK hint lets SQL Server read uncommitted rows, so panels still being
                    ' saved in another transaction are also found.
                    command.CommandText = "SELECT * FROM Panel WITH (NOLOCK) WHERE ID <> @ID AND SerialNumber = @SerialNumber AND Deleted = 0"
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", ID))
                    command.Parameters.Add(CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", serialNumber))
                    Try
                        connection.Open()
                    Catch e As Exception
                        ErrorManagement.LogError(e.ToString)
                        ' Once this is False, every method here that checks CanConnect skips the
                        ' database until the flag is set again.
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader()
                        ' Only the existence of a match matters. The Using blocks dispose the
                        ' reader, the command and the connection on return.
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when at least one non-deleted panel names panelID as its CommsMasterPanel_ID.
    ''' It returns False when none does, when CanConnect is False, or when the open fails.
    ''' </summary>
    Public Shared Function IsPanelAMasterCheck(ByVal panelID As Guid)
        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = connection.CreateCommand
                    command.CommandText = "SELECT * FROM Panel WHERE CommsMasterPanel_ID = @MasterID AND Panel.Deleted = 0 "
                    command.Parameters.Add(CreateParameterWithValue("@MasterID", DbDataType.UniqueIdentifier, 16, panelID))
                    Try
                        connection.Open()
                    Catch e As Exception
                        ErrorManagement.LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the number of non-deleted panels in the database, not counting panel types 6 to 9.
    ''' </summary>
    Public Shared Function NumberOfExistingValvivioPanels() As Integer
        ' -1 separates "could not query" from a real count of 0. It is returned when CanConnect is
        ' False or the open fails.
        Dim result As Integer = -1

        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = connection.CreateCommand
                    ' Counts non-deleted rows whose Type is not 6, 7, 8 or 9. For example, live
                    ' panels of types 1, 6, 9 and 3 plus a deleted type 2 give 2.
                    command.CommandText = "SELECT Count(*) FROM Panel WHERE Deleted = 0 And [Type] <> 6 And [Type] <> 7 And [Type] <> 8 And [Type] <> 9"
                    Try
                        connection.Open()
                    Catch e As Exception
                        ErrorManagement.LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return result
                    End Try
                    Using r As DbDataReader = command.ExecuteReader
                        If r.Read Then
                            ' COUNT(*) yields exactly one row, so Read succeeds whenever the query
                            ' runs.
                            result = CInt(r(0))
                        End If
                    End Using
                End Using
            End Using
        End If

        Return result
    End Function
    ''' <summary>
    ''' Runs on the caller's transaction and connection, so it sees work that is not yet committed
    ''' in that transaction. It returns the IDs of non-deleted panels whose Type is outside the five
    ''' listed panel types, minus every ID that owns an available license of the three enterprise
    ''' lockout kinds. EXCEPT also removes duplicate IDs. It returns Nothing if the connection
    ''' cannot be opened, and an empty list when no panel qualifies.
    ''' </summary>
    Public Shared Function UnclaimedEnterpriseLockoutPanelIDs(ByVal transaction As DbTransaction) As List(Of Guid)
        Dim result As New List(Of Guid)
        Dim closeConnection As Boolean = False
        Using command As DbCommand = transaction.Connection.CreateCommand
            ' EXCEPT is a set difference: a panel ID is dropped as soon as any matching license
            ' row lists it as Owner_ID.
            Dim cmdText = "SELECT ID " &
                          "FROM Panel " &
                          " Where Panel.Deleted = 0 " &
                          "       And Panel.[Type] Not In (@DSCPC1616Type, @DSCPC1832Type, @DSCPC1864Type, @DSCMaxsysType, @DMPXR550Type) " &
                          "Except (Select Owner_ID from [AvailableLicenses]" &
                          "                Where LicenseType in (@lockoutSingle, @lockoutFive, @lockoutTen)) "

            command.CommandText = cmdText
            ' The panel and license kinds are passed as parameters taken from the enums, so the
            ' query follows the enum values rather than fixed numbers in the SQL.
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1616Type", DbDataType.Int, 4, CInt(Enums.PanelType.DSCPC1616)))
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1832Type", DbDataType.Int, 4, CInt(Enums.PanelType.DSCPC1832)))
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1864Type", DbDataType.Int, 4, CInt(Enums.PanelType.DSCPC1864)))
            command.Parameters.Add(CreateParameterWithValue("@DSCMaxsysType", DbDataType.Int, 4, CInt(Enums.PanelType.DSCMaxsys)))
            command.Parameters.Add(CreateParameterWithValue("@DMPXR550Type", DbDataType.Int, 4, CInt(Enums.PanelType.DMPXR550)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutSingle", DbDataType.Int, 4, CInt(Enums.LicenseType.EnterpriseSingleClient)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutFive", DbDataType.Int, 4, CInt(Enums.LicenseType.EnterpriseFivePackClient)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutTen", DbDataType.Int, 4, CInt(Enums.LicenseType.EnterpriseTenPackClient)))
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in it.
            command.Transaction = transaction

            ' The connection is opened only when it is not already open, which leaves an open
            ' connection as the caller set it up.
            If transaction.Connection.State <> ConnectionState.Open Then
                Try
                    transaction.Connection.Open()
                Catch e As Exception
                    ErrorManagement.LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
            End If

            Using reader As DbDataReader = command.ExecuteReader()
                While reader.Read
                    result.Add(CType(reader.Item("ID"), Guid))
                End While
            End Using

            If closeConnection Then transaction.Connection.Close()
        End Using

        Return result
    End Function
    ''' <summary>
    ''' Reloads every panel of a site from the server into the shared table. Rows flagged Deleted =
    ''' 1 raise PanelDeletedFromDatabase if the cache holds them, and are kept out of the merge.
    ''' keepChanges decides whether pending local edits survive the merge. modifiedIDs names rows
    ''' whose Deleted flag is reset to False afterwards. Panels new to the cache raise
    ''' PanelAddedFromDatabase once they are in it.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub

        ' if the table has zero columns then we assume we need to fill the schema
        If table.Columns.Count = 0 Then
            ' Returning here leaves the table with zero columns, which GetPanels checks to return
            ' an empty result.
            If Not FillSchema(table) Then
                Exit Sub ' no database connection so we can't do anything anyway and this is database critical code
            End If
        End If

        Dim deletedIDs As List(Of Guid)
        Dim tmp As DataTable

        ' Clone copies the structure, including the primary key, but no rows. That lets Select and
        ' Merge match tmpTable rows by ID against the cache.
        Dim tmpTable As DataTable = ds.Tables(tableName).Clone

        ' The select command, its @Site_ID parameter and its connection are shared by every
        ' caller. The lock keeps two threads from filling with each other's site or closing each
        ' other's connection mid-fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters.Item("@Site_ID").Value = siteID
            Try
                ' The connection is opened by hand so that a failed open can be logged and
                ' flagged. Fill itself would otherwise open the connection silently and throw.
                theAdapter.SelectCommand.Connection.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                ' Fill returns all of the site's rows, both those flagged Deleted = 1 and those
                ' flagged 0, into the empty clone.
                theAdapter.Fill(tmpTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deferred query over the cached rows of this site. It is enumerated again on each use
        ' below, always before the merge changes the cache.
        Dim serverData = From r As DataRow In ds.Tables(tableName)
                         Where r.RowState <> DataRowState.Deleted AndAlso
                               Equals(r.Item("Site_ID", If(r.RowState = DataRowState.Deleted,
                                                           DataRowVersion.Original,
                                                           DataRowVersion.Default)), siteID)

        ' A panel flagged deleted on the server is announced only if the cache still holds it for
        ' this site. For example, if the server flags panel P and the cache has P, the event
        ' fires; if the cache lacks P, nothing is raised.
        For Each deletedRow As DataRow In tmpTable.Select("Deleted = 1")
            Dim deletedRowID As Guid = deletedRow.Item("ID")
            If serverData.FirstOrDefault(Function(x) Equals(x.Item("ID"), deletedRowID)) IsNot Nothing Then
                RaiseEvent PanelDeletedFromDatabase(deletedRow.Item("ID", If(deletedRow.RowState = DataRowState.Deleted,
                                                                     DataRowVersion.Original, DataRowVersion.Default)))
            End If
        Next

        Dim activeRows As New List(Of DataRow)(tmpTable.Select("Deleted = 0"))
        Dim deletedRows As New List(Of DataRow)

        deletedIDs = New List(Of Guid)
        Dim existingServerRow As DataRow
        ' Sorts each fetched row. Rows flagged Deleted are set aside for removal. Live rows the
        ' cache lacks go into deletedIDs, which despite its name holds the rows to announce as
        ' added once the merge has placed them in the table.
        For Each tmpRow As DataRow In tmpTable.Select()
            Dim deletedRowID As Guid = tmpRow.Item("ID")
            existingServerRow = serverData.FirstOrDefault(Function(x) Equals(x.Item("ID"), deletedRowID))
            If tmpRow.Item("Deleted") = False Then
                ' This should always be true if the database is behaving itself, but seems not always to be the case!
                If existingServerRow Is Nothing Then
                    deletedIDs.Add(deletedRowID)
                End If
            Else
                deletedRows.Add(tmpRow)
            End If
        Next

        ' remove the deleted rows from the temp table so they are no longer shown in the UI
        For Each deletedRow As DataRow In deletedRows
            ' Rows.Remove takes the flagged rows out of the clone completely, so the merge brings
            ' no trace of them in. This method itself does not remove the cached copies of those
            ' panels.
            tmpTable.Rows.Remove(deletedRow)
        Next

        ' GetChanges returns Nothing when the cache has no pending edits, and the server rows are
        ' then merged as they are.
        tmp = table.GetChanges()
        If tmp IsNot Nothing Then
            ' the tmp table has the changed values we want to keep
            ' the schema of the tmp table is therefore correct, as it
            ' has been extracted from dataset that already has the dynamic
            ' colum sets added.
            tmp.Merge(tmpTable, keepChanges)
            ' The first merge combines the pending edits with the server rows. With keepChanges
            ' True, a locally edited Name of "Front" stays current and the server's "Lobby"
            ' becomes its Original value; with False, "Lobby" wins. The second merge copies that
            ' combined result back into tmpTable, so the final merge reapplies local edits rather
            ' than discarding them.
            tmpTable.Merge(tmp)
        End If

        ' Every method in this class that changes the cached table after a refresh locks this same
        ' object first.
        SyncLock ds.Tables(tableName)

            ' With preserveChanges False, each tmpTable row overwrites the cached row that has the
            ' same key. MissingSchemaAction.Ignore drops any columns missing from the table
            ' instead of adding them.
            table.Merge(tmpTable, False, MissingSchemaAction.Ignore)

        End SyncLock

        ' Rows named in modifiedIDs whose Deleted column reads True are set back to False. Rows in
        ' the Deleted state are read through their Original version and then skipped, because
        ' writing to a deleted row throws.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

            Dim undeletedRows = From row In ds.Tables(tableName).Rows.Cast(Of Object)()
                                Where row("Deleted", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)) = True And
                                      modifiedIDs.Contains(row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))

            For Each row As DataRow In undeletedRows
                If row.RowState <> DataRowState.Deleted Then
                    row.Item("Deleted") = False
                End If
            Next

        End If

        ' Find looks up each new ID after the merge, so the event carries the live cached row
        ' rather than the temporary copy.
        For Each deletedID As Guid In deletedIDs
            Dim newRow As DataRow = table.Rows.Find(deletedID)
            If newRow IsNot Nothing Then
                RaiseEvent PanelAddedFromDatabase(newRow)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the panels reached through non-deleted ECU rows of one bank. existingECURows
    ''' decides which cached panels are checked against the server. Cached panels the server no
    ''' longer links to the bank are announced as deleted and removed from the cache, unless
    ''' keepChanges and modifiedIDs cause them to be refetched by ID. The merge and the added-panel
    ''' events then follow the same steps as Populate.
    ''' </summary>
    Public Shared Sub RefreshBankPanels(ByVal bankID As Guid, ByVal existingECURows As IEnumerable(Of DataRow), Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub

        ' if the table has zero columns then we assume we need to fill the schema
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub ' no database connection so we can't do anything anyway and this is database critical code
            End If
        End If

        Dim tmpTable As DataTable = ds.Tables(tableName).Clone
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            ' A panel linked by several ECU rows of the bank comes back once per link. Because
            ' tmpTable has a primary key, Fill updates the row already loaded instead of adding a
            ' duplicate.
            Using command As DbCommand = GetNewCommand("SELECT Panel.* FROM ECU INNER JOIN Panel ON ECU.Panel_ID = Panel.ID WHERE ECU.Deleted = 0 AND ECU.Bank_ID = @Bank_ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", bankID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                    adapter.Fill(tmpTable)
                End Using
            End Using
        End Using

        ' Cached panels whose ID matches a Panel_ID in existingECURows. The Join yields a panel
        ' once for each matching ECU row, and rows in the Deleted state are compared through their
        ' Original values.
        Dim serverData = (From r As DataRow In ds.Tables(tableName)
                          Join ecuRow As DataRow In existingECURows
                          On r.Item("ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)) Equals _
                             ecuRow.Item("Panel_ID", If(ecuRow.RowState = DataRowState.Deleted,
                                                        DataRowVersion.Original,
                                                        DataRowVersion.Default)) Select r)

        ' A modified panel that the bank query missed, that is still cached and that was not newly
        ' added locally is announced as deleted. Its ID is then queued so it can be fetched again
        ' on its own.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim builder As New Text.StringBuilder
            For Each existingRowID As Guid In modifiedIDs
                Dim existingRow As DataRow = Find(existingRowID)
                If tmpTable.Rows.Find(existingRowID) Is Nothing AndAlso
                   existingRow IsNot Nothing AndAlso existingRow.RowState <> DataRowState.Added Then
                    ' Builds a quoted list of IDs. Two IDs a and b become "'a','b'," and lose the
                    ' trailing comma below. Guid.ToString produces only hexadecimal digits and
                    ' hyphens.
                    builder.Append(String.Format("'{0}',", existingRowID.ToString))
                    RaiseEvent PanelDeletedFromDatabase(existingRowID)
                End If
            Next
            'the items added need to be check as they are not part of the bank but were acked so we want to make sure they come back
            If builder.Length > 0 Then
                builder.Remove(builder.Length - 1, 1)
                Using connection As DbConnection = GetNewConnection
                    ' Fetches the queued panels by ID regardless of bank and adds them to
                    ' tmpTable, so the removal loop below treats them as present.
                    Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM Panel WHERE ID IN ({0})", builder.ToString), connection, 90)
                        Try
                            connection.Open()
                        Catch e As Exception
                            ErrorManagement.LogError(e.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        adapter.Fill(tmpTable)
                    End Using
                End Using
            End If
        End If

        ' ToArray takes a snapshot first, because removing rows from the table while the deferred
        ' query still enumerates it would throw. Remove takes a row out of the table completely
        ' instead of marking it Deleted, so no deletion is left pending for a later Save.
        For Each deletedRow As DataRow In serverData.ToArray()
            If tmpTable.Rows.Find(deletedRow.Item("ID", If(deletedRow.RowState = DataRowState.Deleted,
                                                           DataRowVersion.Original,
                                                           DataRowVersion.Default))) Is Nothing Then
                RaiseEvent PanelDeletedFromDatabase(deletedRow.Item("ID", If(deletedRow.RowState = DataRowState.Deleted,
                                                                            DataRowVersion.Original,
                                                                            DataRowVersion.Default)))
                SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(deletedRow)
                End SyncLock
            End If
        Next

        'Find remaining relevant ones off of server
        Dim activeRows As New List(Of DataRow)(tmpTable.Select())

        ' Collects the fetched IDs that are not yet cached, to be announced as added after the
        ' merge. The modified panels refetched above are already cached, so they are not included.
        Dim deletedIDs As New List(Of Guid)
        Dim rowID As Object
        Dim newRow As DataRow
        For Each tmpRow As DataRow In activeRows
            rowID = tmpRow.Item("ID")
            newRow = table.Rows.Find(rowID)
            If newRow Is Nothing Then
                deletedIDs.Add(rowID)
            End If
        Next

        ' Same two-step merge as in Populate: pending local edits are combined with the server
        ' rows according to keepChanges before the final merge.
        Dim tmp As DataTable = table.GetChanges()
        If tmp IsNot Nothing Then
            ' the tmp table has the changed values we want to keep
            ' the schema of the tmp table is therefore correct, as it
            ' has been extracted from dataset that already has the dynamic
            ' colum sets added.
            tmp.Merge(tmpTable, keepChanges)
            tmpTable.Merge(tmp)
        End If

        SyncLock ds.Tables(tableName)

            ' Overwrites the matching cached rows by key, and ignores any columns the table lacks.
            table.Merge(tmpTable, False, MissingSchemaAction.Ignore)

        End SyncLock

        ' Resets the Deleted flag on the rows named in modifiedIDs, in the same way as Populate.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

            Dim undeletedRows = From row In ds.Tables(tableName).Rows.Cast(Of Object)()
                                Where row("Deleted", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)) = True And
                                      modifiedIDs.Contains(row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))

            For Each row As Object In undeletedRows
                ' The query yields Object, so the row is cast to reach RowState. A row in the
                ' Deleted state would throw on assignment.
                If CType(row, DataRow).RowState <> DataRowState.Deleted Then
                    row("Deleted") = False
                End If
            Next

        End If
        ' Looks up each new ID after the merge so the event carries the live cached row.
        For Each deletedID As Guid In deletedIDs
            Dim addedRow As DataRow = table.Rows.Find(deletedID)
            If addedRow IsNot Nothing Then
                RaiseEvent PanelAddedFromDatabase(addedRow)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Refreshes a single panel by ID. Unlike Populate, the server row is merged even when it is
    ''' flagged Deleted = 1. wasModified takes the place of a modifiedIDs list and controls whether
    ''' that flag is reset afterwards.
    ''' </summary>
    Public Shared Sub RefreshPanel(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub

        ' if the table has zero columns then we assume we need to fill the schema
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub ' no database connection so we can't do anything anyway and this is database critical code
            End If
        End If

        Dim deletedIDs As List(Of Guid)
        Dim tmp As DataTable

        Dim tmpTable As DataTable = ds.Tables(tableName).Clone

        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            ' The fetch ignores the Deleted column, so a row that is flagged deleted still lands
            ' in tmpTable and in the cache after the merge.
            Using command As DbCommand = GetNewCommand("SELECT * FROM Panel WHERE ID = @ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", panelID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                    adapter.Fill(tmpTable)
                End Using
            End Using
        End Using

        ' Primary-key lookups on ID elsewhere in this class mean at most one cached row can match
        ' here.
        Dim serverData = From r As DataRow In ds.Tables(tableName)
                         Where r.RowState <> DataRowState.Deleted AndAlso
                               Equals(r.Item("ID"), panelID)

        ' Deletion is announced only for a panel already cached. It fires when the server has no
        ' row with that ID, or has one with Deleted = True; a live server row raises nothing.
        If serverData.Count > 0 Then
            Dim element1 As DataRow = serverData(0)
            'after the item is deleted to the database server it no longer contains the old data values so search for them here
            Dim ID As Guid = CType(element1.Item("ID", If(element1.RowState = DataRowState.Deleted,
                                                          DataRowVersion.Original, DataRowVersion.Default)), Guid)
            'Find the deleted item off of server
            Dim clientPanelRow As DataRow = tmpTable.Rows.Find(ID)
            If clientPanelRow Is Nothing OrElse clientPanelRow.Item("Deleted") = True Then
                RaiseEvent PanelDeletedFromDatabase(ID)
            End If
        End If

        Dim activeRows As DataRow() = tmpTable.Select()

        deletedIDs = New List(Of Guid)
        ' A fetched row that is not yet cached is queued for PanelAddedFromDatabase, whatever its
        ' Deleted flag.
        For Each tmpRow As DataRow In activeRows
            Dim rowID = tmpRow.Item("ID")
            Dim existingServerRow = serverData.FirstOrDefault(Function(x) Equals(x.Item("ID"), rowID))
            If Not existingServerRow Is Nothing Then
                ' This should always be true if the database is behaving itself, but seems not always to be the case!
            Else
                deletedIDs.Add(rowID)
            End If
        Next

        ' Same merge of pending local edits as the other refresh methods, driven by keepChanges.
        tmp = table.GetChanges()
        If tmp IsNot Nothing Then
            ' the tmp table has the changed values we want to keep
            ' the schema of the tmp table is therefore correct, as it
            ' has been extracted from dataset that already has the dynamic
            ' colum sets added.
            tmp.Merge(tmpTable, keepChanges)
            tmpTable.Merge(tmp)
        End If

        SyncLock ds.Tables(tableName)

            ' The server row replaces the cached row with the same key. Columns the table lacks
            ' are ignored.
            table.Merge(tmpTable, False, MissingSchemaAction.Ignore)

        End SyncLock

        ' With keepChanges and wasModified, only the live row for panelID showing Deleted = True
        ' is cleared.
        If keepChanges AndAlso wasModified Then
            Dim undeletedRows = From row In ds.Tables(tableName).Rows.Cast(Of Object)()
                                Where row.RowState <> DataRowState.Deleted AndAlso
                                      Equals(row("ID"), panelID) AndAlso row("Deleted") = True

            For Each row As Object In undeletedRows
                ' Assigning a value makes the row Modified, so the cleared flag is among the
                ' changes GetChanges reports and would be sent by a later save.
                row("Deleted") = False
            Next
        End If

        ' Raises PanelAddedFromDatabase with the live cached row if the panel was newly merged in.
        For Each deletedID As Guid In deletedIDs
            Dim newRow As DataRow = table.Rows.Find(deletedID)
            If newRow IsNot Nothing Then
                RaiseEvent PanelAddedFromDatabase(newRow)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Delegates to Common.GetMaxRowVersion, filtering the Panel table's Site_ID column by the
    ''' given site.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
    End Function

    ''' <summary>
    ''' Reloads the site's panels, then the ACU and ECU tables for the same site, before any panel
    ''' object is built. It then wraps each live cached row of the site in the class matching its
    ''' Type.
    ''' </summary>
    Public Shared Function GetPanels(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Panel)

        Populate(site.ID, False, Nothing)
        ' Populate leaves zero columns only when the schema could not be loaded, and in that case
        ' nothing can be read.
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.Panel)()
        End If

        ACU.Populate(site.ID, False, Nothing)
        ECU.Populate(site.ID, False, Nothing)

        Dim siteData = From row As DataRow In ds.Tables(tableName).Rows
                       Where row.RowState <> DataRowState.Deleted AndAlso CType(row.Item("Site_ID"), Guid) = site.ID

        Dim result As New List(Of Valvivio.Panel)
        For Each row As DataRow In siteData
            ' The Type value is compared with the enum members. For example, a row of type EC2000
            ' becomes a Valvivio.ECU. A row whose Type matches none of the 14 listed members adds
            ' no object to the result.
            Select Case row.Item("Type")
                Case Enums.PanelType.CA100, Enums.PanelType.CA200, Enums.PanelType.CA4000, Enums.PanelType.CA8000, Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN
                    result.Add(New Valvivio.ACU(row, site))
                Case Enums.PanelType.EC1000, Enums.PanelType.EC2000, Enums.PanelType.CA150EVKX
                    result.Add(New Valvivio.ECU(row, site))
                Case Enums.PanelType.DSCMaxsys, Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DMPXR550
                    result.Add(New ICU(row, site))
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Delegates to Common.CreateRow with this table's name.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return Common.CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        ' The cast throws InvalidCastException when the thread's principal is not a
        ' ValvivioPrincipal. The value stays on the shared delete command for the deletes that
        ' follow.
        theAdapter.DeleteCommand.Parameters.Item("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Looks the ID up by the table's primary key and returns Nothing when no cached row has it.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    ''' <summary>
    ''' A row that is detached and has no Original version has never been stored, so it is first
    ''' added to the table. Common.Save then writes it through the shared adapter inside the
    ''' caller's transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Delegates to Common.AcceptChanges for the given row.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
#End Region

    ''' <summary>
    ''' Returns Nothing when CanConnect is False, when the open fails, or when no row has this ID.
    ''' It does not look at Deleted, so the names of deleted panels are returned too.
    ''' </summary>
    Public Shared Function GetPanelName(ByVal panel_ID As Guid) As String
        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = GetNewCommand("SELECT Name FROM Panel WHERE ID = @Panel_ID", connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, "ID", panel_ID))
                    Try
                        connection.Open()
                    Catch e As Exception
                        ErrorManagement.LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    ' CloseConnection closes the connection as soon as the reader is disposed, and
                    ' SingleRow asks the provider for at most one row.
                    Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                        If reader.Read Then
                            Return CStr(reader.Item("Name"))
                        End If
                    End Using
                End Using
            End Using
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on a connection the caller supplies, which must already be open; this method neither
    ''' opens nor closes it. It returns String.Empty when no row matches, and if several rows match,
    ''' the last name read is kept.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        Dim result As String = String.Empty
        Using command As DbCommand = GetNewCommand(90)
            command.CommandText = "SELECT [Name] FROM Panel WHERE ID = @ID"
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Connection = connection
            Using reader As DbDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read
                        result = CStr(reader.Item("Name"))
                    End While
                End If
            End Using
        End Using
        Return result
    End Function

    Public Shared Function IsUsingIPandComms(ByVal IP As String, ByVal Comms_ID As Guid, ByVal Panel_ID As Guid) As Boolean
        'Requires IP, and Comms ID returns true if that IP address is still being used by a panel or site through the same comms item
        If DatabaseState.CanConnect Then
            ' Returns False both when no other panel matches and when the database cannot be
            ' reached. For example, if panels A and B of type 7 share a comms location and IP,
            ' checking A returns True because of B.
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = connection.CreateCommand
                    ' Only panels of types 6 to 9 are checked, the ones
                    ' NumberOfExistingValvivioPanels leaves out. The panel itself is excluded, so
                    ' it does not count as still using its own address.
                    command.CommandText = "SELECT * FROM Panel WHERE CommsLocation = @CommsLocation AND CommsIPAddress = @CommsIPAddress AND Panel.ID <> @Panel_ID AND (Panel.[Type] = '6' OR Panel.[Type] = '7'  OR Panel.[Type] = '8' OR Panel.[Type] = '9') And Panel.Deleted = 0 "
                    command.Parameters.Add(CreateParameterWithValue("@CommsLocation", DbDataType.UniqueIdentifier, 16, Comms_ID))
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    command.Parameters.Add(CreateParameterWithValue("@CommsIPAddress", DbDataType.NVarChar, 50, IP))
                    Try
                        connection.Open()
                    Catch e As Exception
                        ErrorManagement.LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the PanelJumperSettings row for one panel into the ByRef arguments. When no row
    ''' exists, or a nullable column holds DBNull, the caller's value is left as it was passed. If
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Shared Sub RefreshJumperSettings(ByVal panel_ID As Guid, ByRef J18 As String, ByRef J16 As String, ByRef J3 As String, ByRef IOCBTest As String, ByRef DIPSwitch As Boolean, ByRef LastUpdated As DateTime, ByRef PanelTime As Date, ByRef PCBBoardID As String, ByRef PCBBoardRevision As String, ByRef FPGACodeRevision As String, ByRef Master As String, ByRef ModelType As Enums.ModelTypes)
        If Not DatabaseState.CanConnect Then Exit Sub
        Try
            Using command As DbCommand = GetNewCommand(90)
                command.CommandText = "SELECT * FROM PanelJumperSettings WITH (NOLOCK) WHERE Panel_ID = @ID"
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, panel_ID))
                ' The command's Using block does not dispose the connection set on it, so the
                ' Finally below disposes that connection itself.
                command.Connection = GetNewConnection()
                Try
                command.Connection.Open()
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            J16 = CStr(reader.Item("J16"))
                            J18 = CStr(reader.Item("J18"))
                            J3 = CStr(reader.Item("J3"))
                            If Not IsDBNull(reader.Item("IOCBTest")) Then
                                IOCBTest = CStr(reader.Item("IOCBTest"))
                            End If
                            DIPSwitch = CBool(reader.Item("DIPSwitch"))
                            PanelTime = CDate(reader.Item("PanelTime"))

                            LastUpdated = CDate(reader.Item("LastUpdate"))

                            If Not IsDBNull(reader.Item("ModelType")) Then
                                ModelType = CType(CInt(reader.Item("ModelType")), Enums.ModelTypes)
                            End If

                            If Not IsDBNull(reader.Item("PCBBoardID")) Then
                                PCBBoardID = CStr(reader.Item("PCBBoardID"))
                            End If

                            If Not IsDBNull(reader.Item("PCBBoardRevision")) Then
                                PCBBoardRevision = CStr(reader.Item("PCBBoardRevision"))
                            End If

                            If Not IsDBNull(reader.Item("FPGACodeRevision")) Then
                                FPGACodeRevision = CStr(reader.Item("FPGACodeRevision"))
                            End If

                            If Not IsDBNull(reader.Item("Master")) Then
                                Master = CStr(reader.Item("Master"))
                            End If

                        End While
                    End If
                End Using
                Finally
                    ' Runs whether or not the read succeeded, so the connection is released before
                    ' any exception reaches the outer handlers.
                    command.Connection.Dispose()
                End Try
            End Using
        Catch ex As SqlClient.SqlException
            ' Logs the exception text and then its stack trace, each followed by a line break.
            ' Exceptions other than these two kinds propagate to the caller.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            DatabaseState.CanConnect = False
        Catch ex As TypeInitializationException When ex.InnerException.GetType Is GetType(SqlClient.SqlException)
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as one non-deleted panel of the listed types on the site has a numeric
    ''' FirmwareVersion below 9.3. Otherwise, and also on Exit Function or a caught SqlException, it
    ''' ends without assigning a result, so it returns False. Only SqlException is caught.
    ''' </summary>
    Public Shared Function GroupIssueBadFirmwareVersion(s As Valvivio.Site) As Boolean
        'Find out if firmware of any panel being upgraded is older then a certain version where the panel cannot yet recieve firmware
        If Not DatabaseState.CanConnect Then Exit Function
        Try
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = GetNewCommand("SELECT FirmwareVersion FROM Panel WHERE Site_ID = @Site_ID AND [Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND Deleted = 0", connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, s.ID))
                    connection.Open()
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows Then
                            While reader.Read
                                If Not IsDBNull(reader.Item("FirmwareVersion")) Then
                                    ' Only values that parse as Decimal are compared. For example,
                                    ' "9.2" returns True, "9.30" is not below 9.3, and null or
                                    ' non-numeric text is skipped.
                                    If Decimal.TryParse(CType(reader.Item("FirmwareVersion"), String), Nothing) Then
                                        If reader.Item("FirmwareVersion") < 9.3 Then
                                            Return True
                                        End If
                                    End If
                                End If
                            End While
                        End If
                    End Using
                    connection.Close()
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            DatabaseState.CanConnect = False
        End Try
    End Function

    ''' <summary>
    ''' Does not check CanConnect. It returns True only when a row exists with Deleted set, and
    ''' False for a live panel, an unknown ID or a failed open.
    ''' </summary>
    Public Shared Function PanelHasBeenDeleted(id As Guid) As Boolean
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand("SELECT [Deleted] FROM [Panel] WHERE [ID] = @ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
                Try
                    connection.Open()
                Catch e As Exception
                    ErrorManagement.LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

                    If reader.Read Then
                        Return CBool(reader.Item("Deleted"))
                    Else
                        Return False
                    End If

                End Using
            End Using

        End Using
    End Function

    ''' <summary>
    ''' Updates the DeviceStatus table directly and leaves the cached panel table unchanged. If no
    ''' row matches Device_ID, nothing is updated and nothing is inserted. Every exception, not only
    ''' a connection failure, is logged and sets CanConnect to False.
    ''' </summary>
    Friend Shared Sub ChangeStatusDirect(ByVal Device_ID As Guid, ByVal status As Enums.PanelStatus)
        Try
            Using connection As DbConnection = GetNewConnection()
                connection.Open()
                Using command As DbCommand = GetNewCommand("UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID ", connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, status))
                    command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                    command.ExecuteNonQuery()
                End Using
                connection.Close()
            End Using
        Catch e As Exception
            ErrorManagement.LogError(e.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

End Class
End Namespace
