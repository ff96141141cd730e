Imports System.Data.Common
Imports System.Text
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' The operators' responses to events (TransactionResponse rows, one per Alarm row answered), read
''' as the events are opened; and the event searches and site-wide completion of the response page.
''' </summary>
Friend Class TransactionResponse

    Private Shared tableName As String = "TransactionResponse"
    ''' <summary>
    ''' Holds the responses of every event read so far; GetResponseRow merges each event's rows in
    ''' rather than replacing the table.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Select)
        ' One event at a time: GetResponseRow sets @Alarm_ID before each Fill.
        selectCommand.CommandText = "SELECT * FROM TransactionResponse WHERE Alarm_ID = @Alarm_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Alarm_ID", DbDataType.UniqueIdentifier, 16, "Alarm_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' The trailing SELECT hands the new RowVersion back to the row, so a later update of the
        ' same row passes the RowVersion check.
        insertCommand.CommandText = "INSERT INTO TransactionResponse (ID, Alarm_ID, Comment, LastUpdate, LastUpdateBy) VALUES (@ID, @Alarm_ID, @Comment, @LastUpdate, @LastUpdateBy); " &
                                    "SELECT [RowVersion] FROM TransactionResponse WHERE ID = @ID"
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Alarm_ID", DbDataType.UniqueIdentifier, 16, "Alarm_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        AddValueParameters(insertCommand)
        adapter.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Insert)
        ' Alarm_ID is not in the SET list, so a response stays with its event. Matching on the
        ' original RowVersion turns a change made elsewhere since loading into a concurrency
        ' violation.
        updateCommand.CommandText = "UPDATE TransactionResponse SET Comment = @Comment, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; " &
                                    "SELECT [RowVersion] FROM TransactionResponse WHERE ID = @Original_ID"
        AddValueParameters(updateCommand)
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        Return adapter
    End Function

    Private Shared Sub AddValueParameters(ByVal command As DbCommand)
        command.Parameters.Add(CreateParameter("@Comment", DbDataType.NVarChar, -1, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True, ParameterDirection.Input))
        command.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True, ParameterDirection.Input))
    End Sub

    ''' <summary>
    ''' The response to the event, read again from the database (with keepChanges, unsaved edits of
    ''' a loaded response stay); Nothing when the event has none yet.
    ''' </summary>
    Public Shared Function GetResponseRow(ByVal alarmID As Guid, Optional ByVal keepChanges As Boolean = False) As DataRow
        ' The condition short-circuits: with no database, or a schema that cannot be read, the
        ' answer comes from the cache alone.
        If DatabaseState.CanConnect AndAlso (table.Columns.Count > 0 OrElse FillSchema(table)) Then
            Dim source As DataTable = table.Clone()
            ' Setting @Alarm_ID and filling stay under one lock; otherwise a concurrent call could
            ' change the value between the two.
            SyncLock theAdapter.SelectCommand
                ' When the connection cannot be opened, source stays empty and the merge below
                ' adds nothing.
                If OpenConnection(theAdapter.SelectCommand.Connection) Then
                    Try
                        theAdapter.SelectCommand.Parameters("@Alarm_ID").Value = alarmID
                        theAdapter.Fill(source)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End If
            End SyncLock
            SyncLock table
                ' Merge only adds and updates rows, so responses of other events stay, and so does
                ' a cached response no longer in the database.
                table.Merge(source, keepChanges)
            End SyncLock
        End If

        ' The search runs over the whole cached table, and the first live row of the event wins.
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Alarm_ID"), alarmID)).FirstOrDefault
    End Function

    ''' <summary>
    ''' A new response to the event with its comment, in the shared table (Added); Nothing when the
    ''' schema cannot be read.
    ''' </summary>
    Public Shared Function Create(ByVal alarmID As Guid, ByVal comment As String) As DataRow
        ' The column and value pairs are set on the new row, so it already holds its event and
        ' comment when added.
        Dim row As DataRow = CreateRow(tableName, "Alarm_ID", alarmID, "Comment", comment)
        If row IsNot Nothing Then AddRow(row, tableName)
        Return row
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        Common.RejectChanges(row)
    End Sub

    ''' <summary>
    ''' The events of the user's sites that match the search: the open ones (new or on hold) or,
    ''' without openOnly, those of the period (local times); narrowed to a site, panel, device type,
    ''' device (by its location), event type and event class when given (Guid.Empty, -1 and 0 mean
    ''' any), newest first.
    ''' </summary>
    Public Shared Function GetTransactions(ByVal principal As ValvivioPrincipal, ByVal openOnly As Boolean, ByVal fromDate As DateTime?, ByVal toDate As DateTime?,
                                           ByVal siteID As Guid, ByVal panelID As Guid, ByVal deviceType As DeviceType, ByVal deviceName As String,
                                           ByVal transactionType As TransactionType, ByVal generalType As Integer) As List(Of Transaction)
        Dim result As New List(Of Transaction)
        If Not DatabaseState.CanConnect Then Return result

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            ' The text starts empty and is set once every filter has been appended below.
            Using command As DbCommand = GetNewCommand(String.Empty, connection, CommandTimeoutValue.Select)
                Dim query As New StringBuilder("SELECT * FROM Alarm WHERE [Type] = @Type")
                ' The event class is always a filter; it has no "any" value.
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, generalType))
                If openOnly Then
                    ' Open means status N or H, and the period is then ignored.
                    query.Append(" AND Status IN ('N', 'H')")
                Else
                    ' Both bounds are inclusive, and statuses D and R are left out.
                    query.Append(" AND [DateTime] >= @FromDate AND [DateTime] <= @ToDate AND Status <> 'D' AND Status <> 'R'")
                    ' fromDate and toDate must have values when openOnly is False; otherwise
                    ' .Value throws InvalidOperationException. Both bounds are converted to UTC
                    ' before comparison.
                    command.Parameters.Add(CreateParameterWithValue("@FromDate", DbDataType.DateTime, ConvertDateToUTCDate(fromDate.Value)))
                    command.Parameters.Add(CreateParameterWithValue("@ToDate", DbDataType.DateTime, ConvertDateToUTCDate(toDate.Value)))
                End If
                If siteID <> Guid.Empty Then
                    query.Append(" AND Site_ID = @Site_ID")
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                End If
                If panelID <> Guid.Empty Then
                    query.Append(" AND Panel_ID = @Panel_ID")
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panelID))
                End If
                ' -1 cast to DeviceType means any device type.
                If deviceType <> CType(-1, DeviceType) Then
                    query.Append(" AND DeviceType = @DeviceType")
                    command.Parameters.Add(CreateParameterWithValue("@DeviceType", DbDataType.Int, CInt(deviceType)))
                End If
                If Not String.IsNullOrEmpty(deviceName) Then
                    query.Append(" AND Location LIKE @Location")
                    ' The name is wrapped in wildcards, so "Door" matches any location containing
                    ' it. A % or _ inside deviceName also acts as a wildcard.
                    command.Parameters.Add(CreateParameterWithValue("@Location", DbDataType.NVarChar, 52, "%" & deviceName & "%"))
                End If
                ' 0 means any event type.
                If transactionType <> 0 Then
                    query.Append(" AND TransType = @TransType")
                    command.Parameters.Add(CreateParameterWithValue("@TransType", DbDataType.Int, CInt(transactionType)))
                End If
                query.Append(" ORDER BY [DateTime] DESC")
                command.CommandText = query.ToString

                Dim rows As New DataTable("Alarm")
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeoutValue.Select)
                    ' The adapter fills a local table that has nothing to do with the shared
                    ' cache.
                    adapter.Fill(rows)
                End Using

                ' Only the events of the user's own sites are his to answer.
                Dim siteIDs As List(Of Guid) = (From s As Global.Valvivio.Site In principal.Sites Select s.ID).ToList
                ' Rows with a null Site_ID are skipped before the cast, which would otherwise fail
                ' on DBNull.
                result.AddRange(From row As DataRow In rows.Rows Where Not IsDBNull(row("Site_ID")) AndAlso siteIDs.Contains(CType(row("Site_ID"), Guid)) Select New Transaction(row))
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Completes every open event (new or on hold) of the site in the name of the operator, now.
    ''' </summary>
    Public Shared Sub ClearAllAlarms(ByVal siteID As Guid, ByVal operatorName As String)
        ' Nothing is changed and nothing is reported when the database is unreachable.
        If Not DatabaseState.CanConnect Then Return

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return
            ' Held events (H) are completed along with new ones (N), and events already past those
            ' states keep their status and completion fields.
            Using command As DbCommand = GetNewCommand("UPDATE Alarm SET Status = 'C', OperatorDone = @OperatorDone, DateTimeDone = @DateTimeDone " &
                                                       "WHERE Site_ID = @Site_ID AND Status IN ('N', 'H')", connection, CommandTimeoutValue.Insert)
                command.Parameters.Add(CreateParameterWithValue("@OperatorDone", DbDataType.NVarChar, 50, operatorName))
                ' The completion time is stored in UTC, the same form GetTransactions compares its
                ' converted period bounds against.
                command.Parameters.Add(CreateParameterWithValue("@DateTimeDone", DbDataType.DateTime, DateTime.UtcNow))
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                ' The number of rows affected is ignored, so a site with no open events completes
                ' without error.
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class

End Namespace
