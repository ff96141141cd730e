' Keeps an in-memory cache of recent Alarm rows for each site, refreshes it from the database and
' raises shared events when rows are added, removed or change status. SiteTransPopulate is the
' core: it reads the newest 50 rows into a copy of the site's table, drops local rows older than
' that batch, merges the copy in, and then reports status changes. GetSiteTransactions fills a
' site's cache the first time it is asked for and creates a SiteTimer for it; once started, that
' timer calls SiteTransPopulate again and again with KeepChanges set. The Retrieve functions run
' their own queries and do not touch the cache, while Save writes cached rows back through one
' shared adapter.
Imports System.Data.Common
Imports Valvivio.Enums.DbDataType

Namespace DAL

''' <summary>
''' All members are Shared, so every caller shares the same per-site tables, timers and events.
''' </summary>
Friend Class SiteTransactions

#Region "Class Variables And Properties"
    ''' <summary>
    ''' Built once by the shared constructor and used only by Save, so cached rows are always
    ''' written back with the Status/OperatorDone/DateTimeDone update command.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' One table per site Guid. SiteTransPopulate adds a table here before filling it, so having a
    ''' key does not mean the table already has a schema or rows.
    ''' </summary>
    Private Shared SiteTables As Dictionary(Of Guid, DataTable) = New Dictionary(Of Guid, DataTable)
    ''' <summary>
    ''' Filled lazily by GetSiteTransactions. PauseRefresh and ResumeRefresh index it directly, so
    ''' they need that call to have run for the site first.
    ''' </summary>
    Friend Shared SiteTimers As Dictionary(Of Guid, SiteTimer) = New Dictionary(Of Guid, SiteTimer)

#End Region

#Region "Class Events Code"
    ' Events
    Public Shared Event TransactionDeleted(ByVal row As DataRow)
    Public Shared Event TransactionAdded(ByVal row As DataRow)
    ''' <summary>
    ''' Raised after the merge, once for each local row whose Status differed from the database
    ''' value, with the row already holding the new status.
    ''' </summary>
    Public Shared Event TransactionStatusChanged(ByVal row As DataRow)
#End Region

#Region "Class Methods Code"

    ''' <summary>
    ''' Runs before the first use of any shared member, so Save always has an adapter.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateTransDataAdapter()
    End Sub

    ''' <summary>
    ''' Each call returns a new adapter with its own select and update connections.
    ''' SiteTransPopulate builds one per refresh and disposes it, and the shared constructor keeps
    ''' one for Save.
    ''' </summary>
    Private Shared Function CreateTransDataAdapter() As DbDataAdapter
        Dim cmd As DbCommand
        Dim updateCmd As DbCommand
        Dim param As DbParameter

        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Create SelectCommand component
        cmd = GetNewCommand(90)
        updateCmd = GetNewCommand(90)

        ' Newest 50 rows for the site from the last 45 days (GETUTCDATE()-45 subtracts days),
        ' leaving out status 'R'. Because the order is by TransNumber descending, the last row
        ' read has the lowest TransNumber in the batch.
        cmd.CommandText = "SELECT Top 50 * FROM Alarm WITH (NOLOCK) " & _
                          "WHERE Site_ID = @Site_ID " & _
                          "AND [DateTime] > GETUTCDATE()-45 " & _
                          "AND Status <> 'R' " & _
                          "ORDER BY TransNumber DESC "


        cmd.Connection = GetNewConnection()

        ' WHERE parameter
        param = CreateParameter("@Site_ID", UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, _
                     False, ParameterDirection.Input)

        cmd.Parameters.Add(param)

        theAdapter.SelectCommand = cmd

        ' Create Update component

        updateCmd.CommandText = "UPDATE Alarm " & "SET    Status = @Status, OperatorDone = @OperatorDone, DateTimeDone = @DateTimeDone " & _
                        "WHERE  ID = @Original_ID "
        updateCmd.Connection = GetNewConnection()

        Dim Field As String
        ' Only these three columns are written, so edits to any other column of a cached row are
        ' never saved by this adapter.
        Field = "Status"
        param = CreateParameter("@" & Field, NVarChar, 1, Field, DataRowVersion.Current, _
                            False, ParameterDirection.Input)
        updateCmd.Parameters.Add(param)

        Field = "OperatorDone"
        param = CreateParameter("@" & Field, NVarChar, 50, Field, DataRowVersion.Current, _
                            False, ParameterDirection.Input)
        updateCmd.Parameters.Add(param)

        Field = "DateTimeDone"
        param = CreateParameter("@" & Field, DateTime, 8, Field, DataRowVersion.Current, _
                            False, ParameterDirection.Input)
        updateCmd.Parameters.Add(param)

        Field = "ID"
        ' Taking the key from the Original version makes the WHERE clause match the database row
        ' even if ID was changed in memory.
        Dim param2 As DbParameter = CreateParameter("@Original_" & Field, UniqueIdentifier, 16, Field, DataRowVersion.Original, _
                     False, ParameterDirection.Input)
        updateCmd.Parameters.Add(param2)

        theAdapter.UpdateCommand = updateCmd

        Return theAdapter
    End Function

    ''' <summary>
    ''' Brings the site's cached table in line with the database. With KeepChanges, local unsaved
    ''' edits are laid over the fetched values so the merge does not wipe them. Any failure returns
    ''' early and leaves the cached table as it was.
    ''' </summary>
    Public Shared Sub SiteTransPopulate(ByVal SiteID As Guid, Optional ByVal KeepChanges As Boolean = False)

        If Not DatabaseState.CanConnect Then Exit Sub

        Dim SiteTable As DataTable
        SyncLock SiteTables
        ' The lock only covers looking up or creating the table. The fill and merge below run
        ' outside it, and each new table gets the row handlers once, when it is created.
        If SiteTables.ContainsKey(SiteID) Then
            SiteTable = SiteTables(SiteID)
        Else

            SiteTable = Common.CreateTableAndFillSchema(SiteID.ToString, "Alarm")
            SiteTables.Add(SiteID, SiteTable)
            AddHandler SiteTable.RowChanged, AddressOf Row_Changed
            AddHandler SiteTable.RowDeleted, AddressOf Row_Changed
        End If
        End SyncLock

        ' A table whose schema could not be read earlier gets another try here. If it still fails,
        ' no query is run.
        If SiteTable.Columns.Count = 0 Then
            If Not Common.FillSchema(SiteTable, "Alarm") Then 'get fields but not rows.
                Exit Sub
            End If
        End If

        ' empty for new entries. this will be in all case for the initial fill when program start or when site is selected first time
        Dim emptyDtFromDb As DataTable = SiteTable.Clone()
        Dim LastTransNum As Long

        ' This local adapter hides the shared one, so the refresh never shares a command or
        ' connection with Save.
        Using theAdapter = CreateTransDataAdapter()
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = SiteID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Clearing the flag makes every later populate and retrieve return at once until
                ' something sets it again.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(emptyDtFromDb)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                Exit Sub
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End Using

        ' get lowest transnumber from new data to compare with old data
        LastTransNum = If(emptyDtFromDb.Rows.Count = 0, 0, emptyDtFromDb.Rows(emptyDtFromDb.Rows.Count - 1).Field(Of Long)("TransNumber"))

        ' Local rows older than the fetched batch are removed. For example, if the batch holds
        ' TransNumbers 1200 down to 1151, LastTransNum is 1151 and a cached row with original
        ' TransNumber 1140 goes. An empty batch gives 0, so rows with TransNumber 0 or more are
        ' kept.
        Dim removeRows As List(Of DataRow) = New List(Of DataRow)

        ' The rows are scanned in parallel, so adds to the shared list are serialized by the lock.
        Parallel.ForEach(SiteTable.AsEnumerable, Sub(row)
                                                     If row.Field(Of Long)("TransNumber", DataRowVersion.Original) >= LastTransNum Then
                                                         ' nothing
                                                     Else
                                                         SyncLock removeRows
                                                             removeRows.Add(row)
                                                         End SyncLock
                                                     End If
                                                 End Sub)


        ' Delete raises TransactionDeleted through Row_Changed, and AcceptChanges then detaches
        ' the row so the merge does not bring it back.
        For rowIndex = removeRows.Count - 1 To 0 Step -1
            removeRows(rowIndex).Delete()
            removeRows(rowIndex).AcceptChanges()
        Next

        ' OUR TABLE IS READY to MERGE with SOURCE TABLE.

        Dim changedRows As List(Of DataRow) = New List(Of DataRow)

        ' Status changes are found before the merge, by joining non-deleted cached rows to fetched
        ' rows on ID. After the merge both sides would hold the same value.
        For Each changedRow In (From row In SiteTable.AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                                Join DBTableRow In emptyDtFromDb.AsEnumerable
                              On row("ID") Equals DBTableRow("ID")
                            Where row("Status") <> DBTableRow("Status")
                               Select row)
            changedRows.Add(changedRow)
        Next

        ' Holds only rows with pending local edits, or Nothing when there are none.
        Dim list As DataTable = SiteTable.GetChanges

        If KeepChanges And list IsNot Nothing Then
            ' DataTable writes are not thread-safe, so the lock runs each row's work one at a
            ' time. Rows.Find relies on the primary key that Clone copied from the cached table.
            Parallel.ForEach(list.AsEnumerable, Sub(row)
                                                    SyncLock emptyDtFromDb
                                                    If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                        Dim myEditDbRow As DataRow = emptyDtFromDb.Rows.Find(row("ID", DataRowVersion.Original))
                                                        If myEditDbRow IsNot Nothing Then
                                                            If row.RowState = DataRowState.Modified Then
                                                                For i = 0 To row.ItemArray.Count - 1
                                                                    If Not row.Table.Columns(i).ReadOnly Then myEditDbRow(i) = row(i)
                                                                Next
                                                            Else
                                                                ' Dropping the fetched copy keeps the merge from
                                                                ' putting back a row the user deleted locally.
                                                                emptyDtFromDb.Rows.Remove(myEditDbRow)    ' row was deleted! But never supposed to happen.
                                                            End If
                                                        End If
                                                    End If
                                                    End SyncLock

                                                End Sub)
        End If

        ' Fetched rows replace matching rows by key, and new ones are added, which can raise
        ' TransactionAdded.
        SiteTable.Merge(emptyDtFromDb, False)

        ' The events are raised on the calling thread, which is the timer's thread when
        ' AutoRefresh is the caller.
        For Each row In changedRows
            RaiseEvent TransactionStatusChanged(row)
        Next

    End Sub

    ''' <summary>
    ''' Runs a one-off query that bypasses the cache. It returns an empty list when the database is
    ''' marked unreachable, the connection fails or the fill fails.
    ''' </summary>
    Public Shared Function RetrieveSiteTransactions(ByVal siteID As Guid, ByVal startDateTime As Date, _
                                                ByVal endDateTime As Date) As List(Of Transaction)

        Dim strSelectCmd As String

        Dim sitTrans As List(Of Transaction) = New List(Of Transaction)

        If Not DatabaseState.CanConnect Then Return sitTrans

        ' The bounds are given in local time and compared against UTC values in the table. Both
        ' ends are inclusive, and at most 50 rows come back, newest TransNumber first.
        Dim uStartDateTime As Date = ConvertDateToUTCDate(startDateTime)
        Dim uEndDateTime As Date = ConvertDateToUTCDate(endDateTime)

        strSelectCmd = "SELECT Top 50 * FROM Alarm " & _
                       "WHERE Site_ID = @Site_ID " & _
                       "AND [DateTime] >= @startDate " & _
                       "AND [DateTime] <= @endDate " & _
                       "AND [Status] <> 'D' " & _
                       "AND [Status] <> 'R' " & _
                       "ORDER BY TransNumber DESC "

        Using dst As New DataSet
            Using cnt As DbConnection = GetNewConnection()
                Using adp As DbDataAdapter = GetNewDataAdapter(strSelectCmd, cnt, 90)
                    ' SelectCommand's WHERE parameters.
                    Dim param As DbParameter = CreateParameter("@Site_ID", UniqueIdentifier, 16, "Site_ID",
                    DataRowVersion.Current, False, ParameterDirection.Input)

                    adp.SelectCommand.Parameters.Add(param)
                    param = CreateParameter("@startDate", DateTime, 8, "[DateTime]",
                    DataRowVersion.Current, False, ParameterDirection.Input)
                    adp.SelectCommand.Parameters.Add(param)
                    param = CreateParameter("@endDate", DateTime, 8, "[DateTime]",
                    DataRowVersion.Current, False, ParameterDirection.Input)
                    adp.SelectCommand.Parameters.Add(param)

                    adp.SelectCommand.Parameters("@Site_ID").Value = siteID
                    adp.SelectCommand.Parameters("@startDate").Value = uStartDateTime
                    adp.SelectCommand.Parameters("@endDate").Value = uEndDateTime


                    Try
                        cnt.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try

                    If cnt.State = ConnectionState.Open Then
                        Try
                            adp.Fill(dst)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            Return sitTrans
                        End Try

                        ' Rows are checked against the site again before being wrapped.
                        sitTrans = New List(Of Transaction)(From row In dst.Tables(0).Rows
                                    Where Object.Equals(row("Site_ID"), siteID)
                                    Select New Transaction(row))
                    End If
                End Using
            End Using
        End Using
        Return sitTrans
    End Function

    ''' <summary>
    ''' Returns the local time of the site's newest row that is not 'D' or 'R'. It returns Nothing
    ''' (Date.MinValue) when there is no row or the read fails.
    ''' </summary>
    Public Shared Function RetrieveNewestSiteTransactionDate(ByVal siteID As Guid) As DateTime
        Dim strSelectCmd As String
        Dim sitTrans As Date = Nothing

        If Not DatabaseState.CanConnect Then Return sitTrans

        strSelectCmd = "SELECT Top 1 * FROM Alarm " & _
                       "WHERE Site_ID = @Site_ID " & _
                       "AND [Status] <> 'D' " & _
                       "AND [Status] <> 'R' " & _
                       "ORDER BY [DateTime] DESC "

        Using dst As New DataSet
            Using cnt As DbConnection = GetNewConnection()
                Using adp As DbDataAdapter = GetNewDataAdapter(strSelectCmd, cnt, 90)
                    ' SelectCommand's WHERE parameters.
                    Dim param As DbParameter = CreateParameter("@Site_ID", UniqueIdentifier, 16, "Site_ID",
                    DataRowVersion.Current, False, ParameterDirection.Input)

                    adp.SelectCommand.Parameters.Add(param)

                    adp.SelectCommand.Parameters("@Site_ID").Value = siteID

                    Try
                        cnt.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try

                    If cnt.State = ConnectionState.Open Then
                        Try
                            adp.Fill(dst)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            Return sitTrans
                        End Try

                        If dst.Tables(0).Rows.Count > 0 Then
                            ' Stored values are UTC, so they are converted back to local time for
                            ' callers.
                            sitTrans = ConvertDateFromUTCDate(CDate(dst.Tables(0).Rows(0).Item("DateTime")))
                        End If
                    End If
                End Using
            End Using
        End Using
        Return sitTrans
    End Function

    ''' <summary>
    ''' The first request for a site fills its cache synchronously and registers a timer, which
    ''' ResumeRefresh must start.
    ''' </summary>
    Public Shared Function GetSiteTransactions(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Transaction)
        If Not SiteTables.ContainsKey(site.ID) Then SiteTransPopulate(site.ID)

        ' The timer is created with a 100 ms interval but not started. Refreshing begins only when
        ' ResumeRefresh is called.
        If Not SiteTimers.ContainsKey(site.ID) Then
            SiteTimers.Add(site.ID, New SiteTimer(site.ID))
        End If

        ' Covers a first fill that could not open the database or read the schema, so callers get
        ' an empty sequence instead of an error.
        If Not SiteTables.ContainsKey(site.ID) OrElse SiteTables(site.ID).Columns.Count = 0 Then
            Return Enumerable.Empty(Of Transaction)()
        End If

        ' The query is deferred, so the rows are read when the caller enumerates it and reflect
        ' the table at that moment, refreshes included.
        Return (From row As DataRow In SiteTables(site.ID).Rows Where Not row.RowState = DataRowState.Deleted Select New Transaction(row))
    End Function

    ''' <summary>
    ''' Reads a single row by ID and does not touch the cache. It returns Nothing when no row
    ''' matches or the read fails.
    ''' </summary>
    Public Shared Function RetrieveTransaction(ByVal transactionID As Guid) As Transaction
        Dim strSelectCmd As String
        Dim sitTrans As Transaction = Nothing


        ' Get the SELECT command.
        strSelectCmd = "SELECT * FROM Alarm WHERE ID = @Transaction_ID"

        Using dst As New DataSet
            Using cnt As DbConnection = GetNewConnection()
                Using adp As DbDataAdapter = GetNewDataAdapter(strSelectCmd, cnt, 90)

                    ' SelectCommand's WHERE parameters.
                    Dim param As DbParameter = CreateParameter("@Transaction_ID", UniqueIdentifier, 16, "Transaction_ID",
                    DataRowVersion.Current, False, ParameterDirection.Input)

                    adp.SelectCommand.Parameters.Add(param)
                    adp.SelectCommand.Parameters("@Transaction_ID").Value = transactionID

                    ' Get the transactions list
                    Try
                        cnt.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try

                    If cnt.State = ConnectionState.Open Then
                        Try
                            adp.Fill(dst)
                        Catch ex As Exception

                            ErrorManagement.LogError(ex.ToString)
                            Return sitTrans

                        End Try

                        If dst.Tables(0).Rows.Count > 0 Then
                            sitTrans = New Transaction(dst.Tables(0).Rows(0))
                        End If
                    End If
                End Using
            End Using
        End Using
        Return sitTrans
    End Function

    ''' <summary>
    ''' Attached to both RowChanged and RowDeleted of every cached table. Edits in place raise
    ''' nothing here, because status changes are reported by SiteTransPopulate.
    ''' </summary>
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Change
                ' nothing
            Case DataRowAction.Add
                ' Rows read from the database carry an Original version. A row created locally and
                ' not yet accepted does not, so it raises no TransactionAdded.
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent TransactionAdded(e.Row)
                End If
            Case DataRowAction.Delete
                RaiseEvent TransactionDeleted(e.Row)
        End Select
    End Sub


    ' Save method
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Uses the shared adapter, so the enclosing transaction decides when the update of Status,
        ' OperatorDone and DateTimeDone becomes permanent.
        Common.Save(row, theAdapter, transaction)
    End Sub
    ' AcceptChanges method
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        ' Only rows with pending edits are rolled back; detached and unchanged rows are left as
        ' they are.
        If row.RowState = DataRowState.Detached Or row.RowState = DataRowState.Unchanged Then Exit Sub
        row.RejectChanges()
    End Sub

    ''' <summary>
    ''' Reads the event's row again from the database; with keepChanges its unsaved edits stay over
    ''' the values read.
    ''' </summary>
    Public Shared Sub Refresh(ByVal row As DataRow, ByVal keepChanges As Boolean)
        If Not DatabaseState.CanConnect Then Exit Sub

        ' Rows read by the searches may come without a key, which the merge needs.
        If row.Table.PrimaryKey.Length = 0 Then row.Table.PrimaryKey = {row.Table.Columns("ID")}
        ' The clone gets the same schema and key, so Merge can match the fetched row to the
        ' existing one by ID.
        Dim source As DataTable = row.Table.Clone()

        Using cnt As DbConnection = GetNewConnection()
            If Not OpenConnection(cnt) Then Exit Sub
            Using adp As DbDataAdapter = GetNewDataAdapter("SELECT * FROM Alarm WHERE ID = @ID", cnt, 90)
                adp.SelectCommand.Parameters.Add(CreateParameterWithValue("@ID", UniqueIdentifier, row("ID")))
                adp.Fill(source)
            End Using
        End Using

        SyncLock row.Table
            ' The lock on the table keeps this merge from overlapping another writer that locks
            ' the same table. With keepChanges False, the database values replace unsaved edits.
            row.Table.Merge(source, keepChanges)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the timer; a refresh already running finishes.
    ''' </summary>
    Public Shared Sub PauseRefresh(ByVal siteID As Guid)
        SiteTimers(siteID).PauseRefresh()
    End Sub

    Public Shared Sub ResumeRefresh(ByVal siteID As Guid)
        SiteTimers(siteID).ResumeRefresh()
    End Sub

#End Region

#Region "Site Transaction Auto Refresh Class"

    ''' <summary>
    ''' Drives the repeated refresh of one site's cache from a timer.
    ''' </summary>
    Friend Class SiteTimer
        Protected Property SiteID As Guid
        Protected Property Timer As Timers.Timer

        Sub New(ByVal siteID As Guid)
            Me.SiteID = siteID
            ' Timers.Timer raises Elapsed on thread-pool threads and repeats until stopped, so
            ' ticks can overlap when a refresh takes longer than 100 ms.
            Me.Timer = New Timers.Timer(100)
            AddHandler Timer.Elapsed, AddressOf AutoRefresh
        End Sub

        Dim stillRefreshing As Boolean = False
        Private ReadOnly refreshLock As New Object

        Public Event RefreshedEvent()
        Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
            SyncLock refreshLock
                ' The check and the set happen under one lock, so only one tick at a time gets
                ' past this point. Overlapping ticks are skipped, not queued.
                If stillRefreshing Then Exit Sub
                stillRefreshing = True
            End SyncLock
            Try
                SiteTransPopulate(SiteID, True)
                RaiseEvent RefreshedEvent()
            Finally
                ' Resetting the flag in Finally means a failed populate does not block every later
                ' tick. RefreshedEvent is raised only after a populate that did not throw.
                stillRefreshing = False
            End Try
        End Sub

        Public Sub PauseRefresh()
            Timer.Stop()
        End Sub

        Public Sub ResumeRefresh()
            Timer.Start()
        End Sub
    End Class

#End Region

End Class

End Namespace
