' Loads, caches and saves the SMTP settings table through one shared data adapter and the shared
' DataSet ds. The shared constructor builds the adapter once, with a plain SELECT,
' stored-procedure insert and update commands, and a SQL delete keyed on the original ID and
' RowVersion. Populate reads every row into a scratch copy and merges into ds only the rows newer
' than the highest cached RowVersion. GetSMTP refreshes and wraps the cached row. The other
' members pass the SMTP table name or the shared adapter to common helpers, and HostExists checks
' whether a host is configured.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class SMTP

    ''' <summary>
    ''' Shared by all callers; Populate serializes use of its select command and that command's
    ''' connection by locking on the command.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String = "SMTP"
    Private Shared table As DataTable

#Region " Constructors "

    ''' <summary>
    ''' Runs once, before any shared member is first used, so the adapter and table exist before
    ''' Populate, Save or GetSMTP use them.
    ''' </summary>
    Shared Sub New()

        theAdapter = CreateSMTPDataAdapter()
        table = CreateTableAndFillSchema(tableName)

    End Sub

    Private Shared Function CreateSMTPDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim sCmd As DbCommand = GetNewCommand(90)
        Dim iCmd As DbCommand = GetNewCommand(90)
        Dim uCmd As DbCommand = GetNewCommand(90)
        Dim dCmd As DbCommand = GetNewCommand(90)

        '
        '   SELECT Command 
        '
        sCmd.CommandText = "SELECT * FROM SMTP"
        sCmd.Connection = GetNewConnection()

        adapter.SelectCommand = sCmd

        '
        '   Insert Command 
        '
        iCmd.CommandText = "InsertSMTP"
        iCmd.CommandType = CommandType.StoredProcedure

        ' <ID, uniqueidentifier, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <Host, nvarchar(50), Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@Host", DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <From, nvarchar(255), Nullable>
        iCmd.Parameters.Add(CreateParameter("@From", DbDataType.NVarChar, 255, "From", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <MailUser, nvarchar(50), Nullable>
        iCmd.Parameters.Add(CreateParameter("@MailUser", DbDataType.NVarChar, 50, "MailUser", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <Password, nvarchar(50), Nullable>
        iCmd.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <TimeOut, int, Nullable>
        iCmd.Parameters.Add(CreateParameter("@TimeOut", DbDataType.Int, 4, "TimeOut", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <AuthenticationType, int, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@AuthenticationType", DbDataType.Int, 4, "AuthenticationType", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <Port, int, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@Port", DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <EnableSSL, bit, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@EnableSSL", DbDataType.Bit, 1, "EnableSSL", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <UseNonDefaultCredentials, bit, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@UseNonDefaultCredentials", DbDataType.Bit, 1, "UseNonDefaultCredentials", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <SecurityLevel, int, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <LastUpdate, datetime, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <LastUpdateBy, uniqueidentifier, Not Nullable>
        iCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Insert binds only current row values and sends no RowVersion parameter.
        adapter.InsertCommand = iCmd

        '
        '   Update Command 
        '
        uCmd.CommandText = "UpdateSMTP"
        ' Update binds the data columns to current values but identifies the row by its original
        ' ID and RowVersion, the values it had when it was loaded.
        uCmd.CommandType = CommandType.StoredProcedure

        ' <Host, nvarchar(50), Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@Host", DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <From, nvarchar(255), Nullable>
        uCmd.Parameters.Add(CreateParameter("@From", DbDataType.NVarChar, 255, "From", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <MailUser, nvarchar(50), Nullable>
        uCmd.Parameters.Add(CreateParameter("@MailUser", DbDataType.NVarChar, 50, "MailUser", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <Password, nvarchar(50), Nullable>
        uCmd.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <TimeOut, int, Nullable>
        uCmd.Parameters.Add(CreateParameter("@TimeOut", DbDataType.Int, 4, "TimeOut", DataRowVersion.Current, True, ParameterDirection.Input))
        ' <AuthenticationType, int, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@AuthenticationType", DbDataType.Int, 4, "AuthenticationType", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <Port, int, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@Port", DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <EnableSSL, bit, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@EnableSSL", DbDataType.Bit, 1, "EnableSSL", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <UseNonDefaultCredentials, bit, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@UseNonDefaultCredentials", DbDataType.Bit, 1, "UseNonDefaultCredentials", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <SecurityLevel, int, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <LastUpdate, datetime, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <LastUpdateBy, uniqueidentifier, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' <ID, uniqueidentifier, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' <RowVersion, image, Not Nullable>
        uCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = uCmd

        '
        '   Delete Command 
        '
        dCmd.CommandText = "DELETE FROM SMTP WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

        ' The delete matches only when both ID and RowVersion still equal the values read at load
        ' time; if another writer changed the row since, RowVersion differs and no row is deleted.
        dCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        dCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.DeleteCommand = dCmd

        Return adapter
    End Function

#End Region

    ''' <summary>
    ''' KeepChanges decides whether local edits survive a refresh: False lets server values
    ''' overwrite cached rows, True keeps the current values of locally modified rows and refreshes
    ''' only rows still Unchanged.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False)

        ' Skips the refresh once a connection failure has been recorded, leaving ds as it was.
        If Not DatabaseState.CanConnect Then
            Return
        End If

        ' Loads the schema if it is still missing; the short-circuit means FillSchema is tried
        ' only when the table has no columns.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            Return
        End If

        ' Clone copies only the structure, so the fresh fill lands in a scratch table and the
        ' cached rows stay untouched until the merge.
        Dim actual_table As DataTable = ds.Tables(tableName).Clone()

        ' Serializes opening, filling and closing the one shared connection across threads.
        SyncLock theAdapter.SelectCommand

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())

                ' Clearing CanConnect makes later Populate calls return at once.
                DatabaseState.CanConnect = False
                Return
            End Try

            Try
                theAdapter.Fill(actual_table)
            Finally
                ' Closing in Finally releases the connection even when Fill throws; the exception
                ' still propagates to the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        ' Deleted rows are excluded because their fields cannot be read through the current
        ' version; the query is deferred, so it reads ds again each time it is enumerated.
        Dim tSmallestData = From r As DataRow In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted

        ' Only fetched rows whose RowVersion compares greater than this maximum count as changes;
        ' with a cached maximum of 1000, fetched rows at 999 and 1001 yield only the 1001 row.
        Dim iMaxRowVersion As Long = Common.GetMaxRowVersion(tSmallestData)

        ' Pick up the changes

        Dim changes As New List(Of DataRow)(From r As DataRow In actual_table Where TimestampOperators.Compare(r("RowVersion"), iMaxRowVersion) > 0)

        Dim unchangedRows As New List(Of DataRow)

        With tSmallestData
            ' Iterates over a copy because rows are removed from changes inside the loop.
            For Each rChanged As DataRow In changes.ToArray()
                Dim changedID As Object = rChanged("ID")
                ' Rows whose ID is not cached stay in changes; only IDs already cached can be
                ' split off.
                If .FirstOrDefault(Function(x As DataRow) Object.Equals(x("ID"), changedID)) IsNot Nothing Then
                    If KeepChanges Then
                        ' Rows.Find needs the cached table to have a primary key; the ID was just
                        ' found among the cached rows, so the lookup returns a row.
                        Dim rExisting As DataRow = ds.Tables(tableName).Rows.Find(rChanged("id"))
                        ' A cached row with no local edits can take the server values outright, so
                        ' it moves to the list merged without preserving changes.
                        If rExisting.RowState = DataRowState.Unchanged Then
                            unchangedRows.Add(rChanged)
                            changes.Remove(rChanged)
                        End If
                    End If
                End If
            Next
        End With

        ' Locking the cached table keeps concurrent Populate calls from merging into it at the
        ' same time.
        SyncLock ds.Tables(tableName)
            If unchangedRows.Count > 0 Then
                ' preserveChanges False overwrites these rows, which loses nothing because they
                ' had no local edits.
                ds.Merge(unchangedRows.ToArray(), False, MissingSchemaAction.Ignore)
            End If

            ' With KeepChanges True, Merge keeps the current values of locally modified rows and
            ' stores the server values as their original version; with False, server values
            ' replace them.
            ds.Merge(changes.ToArray(), KeepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Refreshes first, then wraps the first cached row; returns Nothing only when no schema is
    ''' loaded, and otherwise expects at least one row.
    ''' </summary>
    Public Shared Function GetSMTP() As Valvivio.SMTP
        Populate()
        If table.Columns.Count = 0 Then Return Nothing
        Return New Valvivio.SMTP(ds.Tables(tableName).Rows(0))
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Searches only the cached rows by primary key without refreshing, so an ID not yet loaded
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' Hands the row to Common.Save with the shared adapter, whose insert, update and delete
    ''' commands are defined in the constructor above.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Expects an open connection. Only the first returned row is checked: the result is True when
    ''' a row exists and its Host is not NULL.
    ''' </summary>
    Public Shared Function HostExists(ByVal connection As DbConnection) As Boolean
        Using cmd As DbCommand = GetNewCommand("SELECT Host FROM SMTP", connection, 90)
            Using reader As DbDataReader = cmd.ExecuteReader()
                If reader.HasRows AndAlso reader.Read() AndAlso Not IsDBNull(reader("Host")) Then
                    Return True
                End If
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Opens its own connection, disposed by Using; a failed open is logged, clears CanConnect and
    ''' gives False instead of throwing.
    ''' </summary>
    Public Shared Function HostExists() As Boolean
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return False
            End Try
            Return HostExists(connection)
        End Using
    End Function

End Class
End Namespace
