' Keeps a shared cached table of alarm transactions in the dataset `ds` in step with the database,
' for one person at a time and for recent unmatched card reads. The shared constructor builds one
' reusable adapter and hooks the cached table's change events. PersonTransPopulate and
' PopulateCardNotFound fetch rows into an empty clone of the cached table, then reconcile or merge
' them into the cache under a lock on that table. GetPersonTransactions refreshes one person's
' rows and wraps them as Transaction objects. Row_Changed turns cache changes into the
' TransactionAdded and TransactionDeleted events.
Imports Valvivio.Tools
Imports Valvivio.Extensions
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
    Friend Class PersonTransactions

        ''' <summary>
        ''' One adapter is shared by every caller, so its select parameters are mutable shared state
        ''' guarded by the SyncLock in PersonTransPopulate.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        ''' <summary>
        ''' Key of the cached table inside `ds`; it is also used as the schema name passed to
        ''' CreateTableAndFillSchema.
        ''' </summary>
        Private Shared tableName As String = "PersonTransaction"
        ''' <summary>
        ''' A table with zero columns means the schema could not be loaded, and both populate
        ''' methods try FillSchema again before fetching.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Runs once, before first use of any shared member, so the adapter and the event handlers
        ''' exist before either populate method runs.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateTransDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName, "Alarm")
            ' Both events go to one handler, which tells additions and deletions apart by
            ' e.Action.
            AddHandler ds.Tables(tableName).RowChanged, AddressOf Row_Changed
            AddHandler ds.Tables(tableName).RowDeleted, AddressOf Row_Changed
        End Sub

        ''' <summary>
        ''' Each command gets its own connection and a 90 value passed to GetNewCommand. The update
        ''' writes only the three operator-handling columns, and its WHERE clause on the original ID
        ''' and RowVersion makes it affect no row if the database row changed since it was read.
        ''' </summary>
        Private Shared Function CreateTransDataAdapter() As DbDataAdapter
            CreateTransDataAdapter = Common.GetNewDataAdapter()

            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            Dim insertCommand As DbCommand = Common.GetNewCommand(90)
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)
            Dim deleteCommand As DbCommand = Common.GetNewCommand(90)

            ' Returns at most 50 non-'D' alarms for the person from the last 45 days, newest
            ' TransNumber first. They are limited to sites joined to the current principal and
            ' session.
            selectCommand.CommandText = "SELECT Top 50 Alarm.* FROM Alarm JOIN ValvivioPrincipalWorkingSites KPS ON Alarm.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID WHERE Person_ID = @Person_ID AND KPS.Session_ID = @Session_ID AND [DateTime] BETWEEN GETUTCDATE()-45 AND GETUTCDATE() AND Alarm.[Status] <> 'D' ORDER BY TransNumber DESC"
            selectCommand.Connection = Common.GetNewConnection()
            selectCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            selectCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            selectCommand.Parameters.Add(Common.CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            CreateTransDataAdapter.SelectCommand = selectCommand

            insertCommand.CommandText = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, OperatorDone, DateTimeDone, DeviceType, AccessType_ID, Person_ID, Credential_ID, Direction, Location, Type, Credential_Number, GivenName, Surname) VALUES (@ID, @Site_ID, @Panel_ID, @TransType, @DateTime, @Status, @OperatorDone, @DateTimeDone, @DeviceType, @AccessType_ID, @Person_ID, @Credential_ID, @Direction, @Location, @Type, @Credential_Number, @GivenName, @Surname)"
            insertCommand.Connection = Common.GetNewConnection()
            insertCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@TransType", DbDataType.Int, 4, "TransType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@DateTime", DbDataType.DateTime, 8, "DateTime", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.NVarChar, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@OperatorDone", DbDataType.NVarChar, 50, "OperatorDone", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@DateTimeDone", DbDataType.DateTime, 8, "DateTimeDone", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@DeviceType", DbDataType.Int, 4, "DeviceType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@AccessType_ID", DbDataType.UniqueIdentifier, 16, "AccessType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Direction", DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Location", DbDataType.NVarChar, 50, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Credential_Number", DbDataType.NVarChar, 50, "Credential_Number", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
            CreateTransDataAdapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UPDATE Alarm SET " & _
                    "   Status = @Status, OperatorDone = @OperatorDone, DateTimeDone = @DateTimeDone " & _
                    "WHERE  ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            updateCommand.Connection = Common.GetNewConnection()
            updateCommand.Parameters.Add(Common.CreateParameter("@Status", DbDataType.NVarChar, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@OperatorDone", DbDataType.NVarChar, 50, "OperatorDone", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@DateTimeDone", DbDataType.DateTime, 8, "DateTimeDone", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' Bound to the Original row version, so the comparison uses the RowVersion value as it
            ' was loaded, not any later edit.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            CreateTransDataAdapter.UpdateCommand = updateCommand
        End Function

        ''' <summary>
        ''' KeepChanges is passed to Merge as preserveChanges. Rows the person already has in the
        ''' cache are neither refetched nor overwritten here; only missing rows are added and
        ''' vanished ones removed.
        ''' </summary>
        Public Shared Sub PersonTransPopulate(ByVal PersonID As Guid, Optional ByVal KeepChanges As Boolean = False)
            If DatabaseState.CanConnect = False Then Exit Sub
            ' Gives up silently when the schema still cannot be loaded, leaving the cache as it
            ' was.
            If table.Columns.Count = 0 AndAlso Common.FillSchema(table, "Alarm") = False Then Exit Sub

            ' Clone copies the columns and primary key but no rows, which lets Rows.Find and Merge
            ' below match rows by key.
            Dim tbl As DataTable = Common.ds.Tables(tableName).Clone()

            ' Setting the shared parameters and filling must happen as one step. Without the lock,
            ' a concurrent call could replace @Person_ID between the assignment and Fill.
            SyncLock theAdapter.SelectCommand
                ' The thread principal must be a ValvivioPrincipal; any other principal makes
                ' DirectCast throw.
                theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = DirectCast(System.Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID
                theAdapter.SelectCommand.Parameters("@Person_ID").Value = PersonID
                theAdapter.SelectCommand.Parameters("@Session_ID").Value = DirectCast(System.Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).SessionID

                ' Exit Sub inside SyncLock still releases the lock.
                If Common.OpenConnection(theAdapter.SelectCommand.Connection) = False Then Exit Sub
                Try
                    theAdapter.Fill(tbl)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' On a failed fill the cache is left untouched; only the exception text is
                    ' logged.
                    Exit Sub
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Remove the cached entries of this person that the database no longer returns
            Dim oldEntriesFromThisPerson As EnumerableRowCollection(Of DataRow) = From row As DataRow In ds.Tables(tableName) Where Object.Equals(row("Person_ID"), PersonID)
            ' ToArray takes a copy first, because removing rows while enumerating the live query
            ' would change the collection being iterated.
            For Each row As DataRow In oldEntriesFromThisPerson.ToArray()
                ' Rows in the Added state are pending inserts that the database cannot return yet,
                ' so they are kept. For example, if the cache holds A, B, C and the database
                ' returns B, C, D, then A is removed, D is added below, and B and C stay as they
                ' are.
                If tbl.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Collect the fetched rows that are not cached yet
            Dim tmpList As New List(Of DataRow)(From databaseRow As DataRow In tbl.Rows _
                                            Where oldEntriesFromThisPerson.FirstOrDefault(Function(x) Object.Equals(x("ID"), databaseRow("ID"))) Is Nothing _
                                            Select databaseRow)

            ' Add new rows to Main dataset
            SyncLock ds.Tables(tableName)
                ' MissingSchemaAction.Ignore drops any fetched column the cached table lacks
                ' instead of adding it.
                ds.Merge(tmpList.ToArray(), KeepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

        ''' <summary>
        ''' Fetches up to five alarms of TransType 26 or 29 with no Person_ID from the last five
        ''' minutes (UTC) on the principal's session sites. It builds its own connection, command
        ''' and adapter, so it needs no lock on the shared adapter.
        ''' </summary>
        Public Shared Sub PopulateCardNotFound()
            If DatabaseState.CanConnect = False Then Exit Sub
            ' Same schema retry as in PersonTransPopulate.
            If table.Columns.Count = 0 AndAlso Common.FillSchema(table, "Alarm") = False Then Exit Sub

            Dim tbl As DataTable = Common.ds.Tables(tableName).Clone()

            Using cn As DbConnection = Common.GetNewConnection
                Dim cmdText As String = "SELECT TOP 5 Alarm.* FROM Alarm JOIN ValvivioPrincipalWorkingSites KPS ON Alarm.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID WHERE TransType IN (26, 29) AND Person_ID IS NULL AND [DateTime] > @DateTime AND [Status] <> 'D' AND KPS.Session_ID = @Session_ID ORDER BY TransNumber DESC"

                Using selectCommand As DbCommand = Common.GetNewCommand(cmdText, cn, 90)
                    selectCommand.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, DirectCast(System.Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID))
                    selectCommand.Parameters.Add(Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, Date.UtcNow.AddMinutes(-5)))
                    selectCommand.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, DirectCast(System.Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).SessionID))

                    Using theAdapter As DbDataAdapter = Common.GetNewDataAdapter(selectCommand, 90)
                        ' Exit Sub here still disposes the adapter, command and connection through
                        ' the enclosing Using blocks.
                        If Common.OpenConnection(cn) = False Then Exit Sub
                        Try
                            theAdapter.Fill(tbl)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            Exit Sub
                        Finally
                            cn.Close()
                        End Try

                    End Using
                End Using
            End Using
            SyncLock Common.ds.Tables(tableName)
                ' Unlike PersonTransPopulate, preserveChanges is False, so fetched rows that match
                ' a cached primary key overwrite the cached values. Older cached rows are never
                ' removed by this method.
                Common.ds.Tables(tableName).Merge(tbl, False)
            End SyncLock

        End Sub

        ' Handle the RowChanged event.
        Private Shared Sub Row_Changed(ByVal sender As Object, _
                ByVal e As DataRowChangeEventArgs)

            ' Other actions, such as Change or Commit, raise no event.
            Select Case e.Action
                Case DataRowAction.Add
                    ' A row added locally with Rows.Add is in the Added state and has no Original
                    ' version, so only rows that already carry an Original version raise
                    ' TransactionAdded.
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent TransactionAdded(e.Row)
                    End If
                Case DataRowAction.Delete
                    ' Arrives through the RowDeleted subscription. The row is already marked
                    ' deleted, so handlers can only read its Original version.
                    RaiseEvent TransactionDeleted(e.Row)
            End Select
        End Sub

        ' =================================================================================== '
        ' ++++++++++++++++++++++++++++++++++++  EVENTS  +++++++++++++++++++++++++++++++++++++ '
        ' =================================================================================== '

        Public Shared Event TransactionDeleted(ByVal row As DataRow)
        ''' <summary>
        ''' Raised from Row_Changed on whichever thread changed the cached table, which can be a
        ''' caller of either populate method.
        ''' </summary>
        Public Shared Event TransactionAdded(ByVal row As DataRow)


        ''' <summary>
        ''' The cache is refreshed first. If that fails for connection or fetch reasons, the rows
        ''' already cached for the person are still returned.
        ''' </summary>
        Public Shared Function GetPersonTransactions(personID As Guid) As IEnumerable(Of Transaction)
            PersonTransPopulate(personID)
            ' Guards against an unloaded schema, where reading "Person_ID" below would throw.
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Transaction)()

            Dim lst As List(Of DataRow)
            SyncLock ds.Tables(tableName)
                ' Object.Equals compares a boxed Guid with the column value; rows whose Person_ID
                ' is DBNull never match.
                lst = (From row As DataRow In ds.Tables(tableName).Rows Where Object.Equals(row("Person_ID"), personID)).ToList()
            End SyncLock
            ' The matching rows are copied under the table lock, so the caller enumerates a
            ' snapshot taken at this call; later merges or removals are not reflected.
            Return From row In lst Select New Transaction(row)
        End Function

    End Class
End Namespace
