' Keeps in-memory caches of alarm rows from the database and raises row-level events when cached
' rows are added, removed or change status. Per principal, GetTransactions builds a DataTable on
' first use through Populate and registers a timer object that, once started, calls Populate in
' the background and keeps local edits. Populate refills a cloned copy of the table, trims stale
' rows, reapplies pending changes and merges the result into the cached table. Anti-passback
' alarms are kept in one shared table in Common.ds, refreshed per site and then read back as
' Transaction objects.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Timers
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Holds one cached DataTable per principal ID, shared across all callers; Populate is the only
    ''' code that creates or refreshes these tables, and GetTransactions creates them on first
    ''' request.
    ''' </summary>
    Friend Class PrincipalTransactions
        ''' <summary>
        ''' Built once by the shared constructor; Populate declares and disposes its own adapter on
        ''' each call instead of using this field.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        ''' <summary>
        ''' Keyed by principal ID; row handlers are attached once, when Populate first creates a
        ''' principal's table.
        ''' </summary>
        Private Shared PrincipalTables As New Dictionary(Of Guid, DataTable)
        ''' <summary>
        ''' Keyed by the principal object rather than its ID; PauseRefresh and ResumeRefresh look
        ''' timers up here.
        ''' </summary>
        Friend Shared PrincipalTimers As New Dictionary(Of ValvivioPrincipal, PrincipalTimer)

        Public Shared Event TransactionRemoved(ByVal row As DataRow)
        Public Shared Event TransactionAdded(ByVal row As DataRow)
        ''' <summary>
        ''' Raised by Populate after the merge, once for each cached row whose Status differed from
        ''' the freshly filled row with the same ID.
        ''' </summary>
        Public Shared Event TransactionStatusChanged(ByVal row As DataRow)

        Shared Sub New()
            theAdapter = CreatePrincipalTransactionsDataAdapter()
        End Sub

        ''' <summary>
        ''' Wraps a System.Timers.Timer whose Elapsed callback runs on a thread-pool thread and
        ''' refreshes one principal's table.
        ''' </summary>
        Friend Class PrincipalTimer
            Protected Property Principal As ValvivioPrincipal
            Protected Property Timer As Timer
            Public Event RefreshedEvent()
            ''' <summary>
            ''' Set under refreshLock, so when a refresh takes longer than the interval, later ticks
            ''' skip instead of running Populate concurrently.
            ''' </summary>
            Private stillRefreshing As Boolean = False
            Private ReadOnly refreshLock As New Object

            Public Sub New(ByVal principal As ValvivioPrincipal)
                Me.Principal = principal
                ' The interval is 100 ms, but a new System.Timers.Timer is disabled, so no refresh
                ' runs until ResumeRefresh starts it.
                Me.Timer = New Timer(100)
                AddHandler Me.Timer.Elapsed, AddressOf AutoRefresh
            End Sub

            Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
                Dim startRefresh As Boolean = False
                SyncLock refreshLock
                    If Not stillRefreshing Then
                        stillRefreshing = True
                        startRefresh = True
                    End If
                End SyncLock
                If startRefresh Then
                    Try
                        ' Passes preserveChanges True so rows the user has modified or deleted
                        ' locally keep those edits across the refresh.
                        Populate(Me.Principal, True)
                        RaiseEvent RefreshedEvent()
                    Finally
                        ' Runs in Finally so an exception from Populate or a RefreshedEvent
                        ' handler still lets later ticks refresh.
                        stillRefreshing = False
                    End Try
                End If
            End Sub

            Public Sub PauseRefresh()
                Me.Timer.Stop()
            End Sub

            Public Sub ResumeRefresh()
                Me.Timer.Start()
            End Sub
        End Class

        ''' <summary>
        ''' Refreshes the principal's cached table: fills a clone, drops cached rows older than the
        ''' fetched range, records status changes, optionally copies pending local edits onto the
        ''' fresh rows, then merges the fresh rows into the cache.
        ''' </summary>
        Friend Shared Sub Populate(ByVal principal As ValvivioPrincipal, ByVal preserveChanges As Boolean)
            ' With no database connection the cache is left as it is, so GetTransactions then
            ' finds no table for a first-time principal.
            If Not DatabaseState.CanConnect Then Exit Sub

            Dim theTable As DataTable
            Dim freshTable As DataTable

            If PrincipalTables.ContainsKey(principal.ID) Then
                theTable = PrincipalTables(principal.ID)
            Else
                ' A new table is created with the Alarm schema and registered before any fill, so
                ' later calls reuse it even if this fill fails.
                theTable = Common.CreateTableAndFillSchema(principal.ID.ToString, "Alarm")
                PrincipalTables.Add(principal.ID, theTable)
                AddHandler theTable.RowChanged, AddressOf Row_Changed
                AddHandler theTable.RowDeleted, AddressOf Row_Changed
            End If

            ' A table whose schema could not be loaded earlier is retried here; without columns
            ' the clone and merge below could not work.
            If theTable.Columns.Count = 0 Then
                If Not Common.FillSchema(theTable, "Alarm") Then Exit Sub
            End If

            ' Clone copies columns, constraints and the primary key but no rows, giving freshTable
            ' the key that Rows.Find needs later.
            freshTable = theTable.Clone

            ' Each call builds and disposes its own adapter, so concurrent calls for different
            ' principals do not share parameter values.
            Using theAdapter = CreatePrincipalTransactionsDataAdapter()
                theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principal.ID
                theAdapter.SelectCommand.Parameters("@Session_ID").Value = principal.SessionID
                ' If the connection cannot be opened, the cache is left untouched.
                If Not Common.OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
                Try
                    theAdapter.Fill(freshTable)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    Exit Sub
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End Using

            ' The query orders by TransNumber descending, so the last filled row holds the lowest
            ' fetched number; for fetched numbers 120 down to 71 this is 71, and an empty result
            ' gives 0.
            Dim currentTransNumber = If(freshTable.Rows.Count = 0, 0, freshTable.Rows(freshTable.Rows.Count - 1).Field(Of Long)("TransNumber"))

            Dim toRestore As New List(Of DataRow)
            Parallel.ForEach(theTable.AsEnumerable, _
                             Sub(rowToCheck)
                                 ' The Original version is read so locally modified rows are
                                 ' compared by their database value; rows with a number below the
                                 ' fetched range, such as 65 when the lowest is 71, are collected
                                 ' for removal.
                                 If rowToCheck.Field(Of Long)("TransNumber", DataRowVersion.Original) < currentTransNumber Then
                                     SyncLock toRestore
                                         toRestore.Add(rowToCheck)
                                     End SyncLock
                                 End If
                             End Sub)

            For rowNumber As Integer = toRestore.Count - 1 To 0 Step -1
                Dim row = toRestore.Item(rowNumber)
                ' Delete followed by AcceptChanges removes the row outright, and the Delete raises
                ' TransactionRemoved through Row_Changed.
                row.Delete()
                row.AcceptChanges()
            Next

            Dim rowsToChangeStatus As New List(Of DataRow)

            ' Joins surviving cached rows to fresh rows on ID and keeps the cached rows whose
            ' Status differs, before the merge overwrites them.
            For Each row In theTable.AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted).Join(freshTable.AsEnumerable, Function(rowIn) rowIn.Item("ID"), _
                                                       Function(DBTableRow) DBTableRow.Item("ID"), _
                                                       Function(outerRow, DBTableRow) New With {.row = outerRow, .DBTableRow = DBTableRow}) _
                                                  .Where(Function(a) a.row.Item("Status") <> a.DBTableRow.Item("Status")) _
                                                  .Select(Function(a) a.row)
                rowsToChangeStatus.Add(row)
            Next

            ' GetChanges returns Nothing when the table has no pending changes, which the next
            ' check relies on.
            Dim theTableChanges = theTable.GetChanges  ' capture changes so we can reapply them after we refresh the table

            If preserveChanges And theTableChanges Is Nothing = False Then
                Parallel.ForEach(theTableChanges.AsEnumerable, _
                                 Sub(dtr)
                                     SyncLock freshTable
                                     If dtr.RowState = DataRowState.Modified Or _
                                        dtr.RowState = DataRowState.Deleted Then

                                         ' A deleted row exposes its ID only in the Original
                                         ' version, so the version is chosen by row state.
                                         Dim mergerow = freshTable.Rows.Find(dtr.Item("ID", If(dtr.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)))

                                         If mergerow IsNot Nothing Then
                                             If dtr.RowState = DataRowState.Modified Then
                                                 For i = 0 To dtr.ItemArray.Count - 1
                                                     ' Read-only columns are skipped because assigning
                                                     ' them throws.
                                                     If Not dtr.Table.Columns(i).ReadOnly Then mergerow(i) = dtr(i)
                                                 Next
                                             Else
                                                 ' Removing the fresh copy keeps the merge from
                                                 ' bringing back a row the user has deleted locally.
                                                 freshTable.Rows.Remove(mergerow)
                                             End If
                                         End If
                                     End If
                                     End SyncLock
                                 End Sub)
            End If

            ' With preserveChanges False the fresh values overwrite the cached current values for
            ' matching IDs, and fresh rows with new IDs are added.
            theTable.Merge(freshTable, False)

            ' Events are raised after the merge so handlers see the updated row values.
            For Each row In rowsToChangeStatus
                RaiseEvent TransactionStatusChanged(row)
            Next
        End Sub

        ''' <summary>
        ''' Creates and fills the principal's table on first call, then returns a deferred query
        ''' over its rows that is evaluated against the live table each time it is enumerated.
        ''' </summary>
        Friend Shared Function GetTransactions(ByVal principal As ValvivioPrincipal) As IEnumerable(Of Transaction)
            If PrincipalTables.ContainsKey(principal.ID) = False Then
                Populate(principal, False)
                ' The timer is registered only on the call that first finds no table, and it stays
                ' stopped until ResumeRefresh.
                If Not PrincipalTimers.ContainsKey(principal) Then PrincipalTimers.Add(principal, New PrincipalTimer(principal))
            End If

            ' Populate exits without creating a table only when no connection is available; then
            ' an empty sequence is returned.
            If PrincipalTables.ContainsKey(principal.ID) = False Then Return Enumerable.Empty(Of Transaction)()

            Return From row In PrincipalTables(principal.ID)
                   Where row.RowState <> DataRowState.Deleted
                   Select New Transaction(row)
        End Function

        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    ' A row added and not yet accepted has no Original version, so it does not
                    ' raise TransactionAdded.
                    If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TransactionAdded(e.Row)
                Case DataRowAction.Delete
                    RaiseEvent TransactionRemoved(e.Row)
            End Select
        End Sub

        ''' <summary>
        ''' The select returns up to 50 non-'R' alarms from the last 45 days for sites linked to the
        ''' principal's session, newest TransNumber first.
        ''' </summary>
        Private Shared Function CreatePrincipalTransactionsDataAdapter() As DbDataAdapter
            Dim da = Common.GetNewDataAdapter
            Dim daCommand = Common.GetNewCommand(90)

            Dim daUpdateCommand = Common.GetNewCommand(90)

            daCommand.CommandText = "SELECT TOP 50 Alarm.* FROM Alarm WITH (NOLOCK) JOIN ValvivioPrincipalWorkingSites kps WITH (NOLOCK) ON Alarm.Site_ID = kps.Site_ID WHERE kps.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " & _
                            " AND kps.Session_ID = @Session_ID AND [DateTime] > GETUTCDATE()-45 AND [Status] <> 'R' ORDER BY TransNumber DESC"

            daCommand.Connection = Common.GetNewConnection
            daCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            daCommand.Parameters.Add(Common.CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            da.SelectCommand = daCommand

            ' The update writes only Status, OperatorDone and DateTimeDone, and matches on the
            ' original ID and RowVersion, so a row changed in the database since it was read
            ' updates nothing.
            daUpdateCommand.CommandText = "UPDATE Alarm SET " & _
                                    "   Status = @Status, " & _
                                    "OperatorDone = @OperatorDone, " & _
                                    "DateTimeDone = @DateTimeDone " & _
                                    "WHERE  ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            daUpdateCommand.Connection = Common.GetNewConnection

            daUpdateCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.NVarChar, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCommand.Parameters.Add(Common.CreateParameter("@OperatorDone", DbDataType.NVarChar, 50, "OperatorDone", DataRowVersion.Current, False, ParameterDirection.Input))
            daUpdateCommand.Parameters.Add(Common.CreateParameter("@DateTimeDone", DbDataType.DateTime, 8, "DateTimeDone", DataRowVersion.Current, False, ParameterDirection.Input))

            daUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            daUpdateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            da.UpdateCommand = daUpdateCommand

            Return da
        End Function

        ''' <summary>
        ''' GetTransactions must have registered a timer for this principal first, or the dictionary
        ''' lookup throws KeyNotFoundException.
        ''' </summary>
        Public Shared Sub PauseRefresh(ByVal principal As ValvivioPrincipal)
            PrincipalTimers(principal).PauseRefresh()
        End Sub

        Public Shared Sub ResumeRefresh(ByVal principal As ValvivioPrincipal)
            PrincipalTimers(principal).ResumeRefresh()
        End Sub
    End Class

    ''' <summary>
    ''' Caches anti-passback alarms for all sites in one table in Common.ds, refreshed one site at a
    ''' time.
    ''' </summary>
    Friend Class AntiPassbackAlarms
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "AntiPassbackAlarm"
        Private Shared table As DataTable

        Public Shared Event TransactionDeleted(ByVal row As DataRow)
        Public Shared Event TransactionAdded(ByVal row As DataRow)

        Shared Sub New()
            theAdapter = CreateAlarmsDataAdapter()

            table = Common.CreateTableAndFillSchema(tableName, "Alarm")

            ' Handlers are attached to the table named AntiPassbackAlarm in Common.ds, which the
            ' methods below trim and merge into.
            AddHandler Common.ds.Tables(tableName).RowChanged, AddressOf Row_Changed
            AddHandler Common.ds.Tables(tableName).RowDeleted, AddressOf Row_Changed
        End Sub

        Private Shared Function CreateAlarmsDataAdapter() As DbDataAdapter
            Dim da = Common.GetNewDataAdapter
            Dim daCommand = Common.GetNewCommand(90)
            daCommand.CommandText = "SELECT * FROM Alarm WHERE Type = 2 And Credential_ID IS NOT NULL AND [DateTime] >= @DateTime AND (TransType = '30' OR TransType = '61') AND Site_ID = @Site_ID ORDER BY [DateTime] DESC "
            daCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            daCommand.Parameters.Add(Common.CreateParameter("@DateTime", DbDataType.DateTime, 8, "[DateTime]", DataRowVersion.Current, False, ParameterDirection.Input))
            daCommand.Connection = Common.GetNewConnection
            da.SelectCommand = daCommand
            Return da
        End Function

        ''' <summary>
        ''' Replaces one site's cached rows with the database's current set, keeping rows added
        ''' locally and leaving existing matching rows untouched.
        ''' </summary>
        Public Shared Sub AntiPassbackPopulate(ByVal SiteID As Guid)

            If Not DatabaseState.CanConnect Then Exit Sub

            If table.Columns.Count = 0 Then
                If Not Common.FillSchema(table, "Alarm") Then Exit Sub
            End If

            Dim freshTable = Common.ds.Tables(tableName).Clone

            ' The adapter is shared, so setting parameters and filling happen under one lock to
            ' keep concurrent callers from mixing site IDs.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@DateTime").Value = Date.UtcNow.AddDays(-3)
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = SiteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Marking the connection unavailable makes later Populate and
                    ' AntiPassbackPopulate calls exit early.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    theAdapter.Fill(freshTable)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    Exit Sub
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Delete any rows that aren't in freshTable
            Dim siteRows = From Row In Common.ds.Tables(tableName)
                           Where Equals(Row("Site_ID"), SiteID)
                           Select Row

            SyncLock Common.ds.Tables(tableName)
            For Each row In siteRows.ToArray
                ' Example: cached rows A and B plus locally added C, fresh rows B and D; A is
                ' removed and raises TransactionDeleted, C and B stay.
                If freshTable.Rows.Find(row("ID")) Is Nothing And Not row.RowState = DataRowState.Added Then
                    Common.ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
            End SyncLock

            ' siteRows is a deferred query, so it runs again here after the removals; only fresh
            ' rows with IDs not yet cached, D in the example, are selected.
            Dim theRows As New List(Of DataRow)(From databaseRow As DataRow In freshTable.Rows
                                                 Where siteRows.FirstOrDefault(Function(x) Equals(x("ID"), databaseRow("ID"))) Is Nothing
                                                 Select databaseRow)

            SyncLock Common.ds.Tables(tableName)
                ' Only new rows are merged, so the cached copy of an existing alarm is not updated
                ' from the database here.
                Common.ds.Merge(theRows.ToArray, True, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Refreshes the site's rows and returns a list of transactions for that site built from
        ''' the cached table.
        ''' </summary>
        Public Shared Function GetAntiPassbackAlarms(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Transaction)
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@DateTime").Value = Format(Date.UtcNow.AddMinutes(-3), "yyyy-MM-dd HH:mm:ss")
            End SyncLock
            AntiPassbackPopulate(site.ID)
            ' If the Alarm schema never loaded, there are no rows to read and an empty sequence is
            ' returned.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Transaction)()
            ' The cached table is read into a list under its lock before this returns.
            SyncLock Common.ds.Tables(tableName)
                Return (From row In Common.ds.Tables(tableName).Rows
                       Where Equals(row("Site_ID"), site.ID) _
                       Select New Transaction(row)).ToList
            End SyncLock
        End Function

        ''' <summary>
        ''' Rows.Remove in AntiPassbackPopulate raises RowDeleted with the Delete action, so each
        ''' stale row removed there raises TransactionDeleted.
        ''' </summary>
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            Select Case e.Action
                Case DataRowAction.Add
                    If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TransactionAdded(e.Row)
                Case DataRowAction.Delete
                    RaiseEvent TransactionDeleted(e.Row)
            End Select
        End Sub
    End Class
End Namespace
