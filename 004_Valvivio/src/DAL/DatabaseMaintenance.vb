Imports Valvivio.Enums
Imports System.Data.Common
Imports System.IO
Imports System.Text

Namespace DAL
''' <summary>
''' Backup, restore, purge, shrink and the server facts, in plain T-SQL on the program's own
''' connection. Backups are written by the server into its default backup folder, one file a day
''' named after the database (for example Aurora_20250131.kad); the file's full path comes back
''' from the server's backup history. Restores, logins and the file checks need the program to run
''' on the database server itself.
''' </summary>
Friend Class DatabaseMaintenance

    ''' <summary>
    ''' The ScheduledTaskLastRun row of the manual backup (the schema seeds it). RunStatus 1 asks the
    ''' agent for a backup, 2 reports one done and 3 one failed.
    ''' </summary>
    Public Shared ReadOnly ManualBackupID As New Guid("b4c0f1e2-0a11-4d5e-9b1a-000000000001")

    Private Const BackupExtension As String = ".kad"

    ''' <summary>
    ''' SERVERPROPERTY('EngineEdition') of SQL Server Express.
    ''' </summary>
    Private Const ExpressEngineEdition As Integer = 4

#Region "Server"

    ''' <summary>
    ''' True for SQL Server Express. Uses the connection without the edition check, which itself
    ''' asks this. False when the server cannot be reached (CanConnect is then cleared) or does
    ''' not tell its edition, so an unknown server counts as a full one.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean
        Dim edition As Object = ExecuteScalar("SELECT CAST(SERVERPROPERTY('EngineEdition') AS int)")
        Return edition IsNot Nothing AndAlso Not IsDBNull(edition) AndAlso CInt(edition) = ExpressEngineEdition
    End Function

    ''' <summary>
    ''' True when the database server runs on this machine.
    ''' </summary>
    Public Shared Function IsLocalServer() As Boolean
        Dim machineName As Object = ExecuteScalar("SELECT CAST(SERVERPROPERTY('MachineName') AS nvarchar(128))")
        Return machineName IsNot Nothing AndAlso Not IsDBNull(machineName) AndAlso String.Equals(CStr(machineName), Environment.MachineName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The version stored in DatabaseVersion, or an empty string when it cannot be read.
    ''' </summary>
    Public Shared Function DatabaseVersion() As String
        Dim version As Object = ExecuteScalar("SELECT TOP 1 [Version] FROM DatabaseVersion")
        If version Is Nothing OrElse IsDBNull(version) Then Return String.Empty
        Return CStr(version)
    End Function

    ''' <summary>
    ''' Sizes in GB: the result is all files together, gbLimit the data files (what the Express
    ''' edition limits) and gbUsed the space in use inside all files. -1 when they cannot be read.
    ''' </summary>
    Public Shared Function DatabaseSize(ByRef gbLimit As Double, ByRef gbUsed As Double) As Double
        Dim query As String = "SELECT SUM(CAST(size AS bigint)) * 8 / 1048576.0 AS Total, " &
                              "SUM(CASE WHEN [type] = 0 THEN CAST(size AS bigint) ELSE 0 END) * 8 / 1048576.0 AS DataFiles, " &
                              "SUM(CAST(FILEPROPERTY(name, 'SpaceUsed') AS bigint)) * 8 / 1048576.0 AS Used " &
                              "FROM sys.database_files"
        Dim table As DataTable = GetTable(query)
        If table Is Nothing OrElse table.Rows.Count = 0 OrElse IsDBNull(table.Rows(0)("Total")) Then Return -1
        gbLimit = CDbl(table.Rows(0)("DataFiles"))
        gbUsed = If(IsDBNull(table.Rows(0)("Used")), 0, CDbl(table.Rows(0)("Used")))
        Return CDbl(table.Rows(0)("Total"))
    End Function

    ''' <summary>
    ''' One line per table, largest first: name, rows and reserved KB. Empty when it cannot be read.
    ''' </summary>
    Public Shared Function GetTableSizes() As String
        Dim query As String = "SELECT t.name AS TableName, " &
                              "SUM(CASE WHEN a.[type] = 1 THEN p.[rows] ELSE 0 END) AS [Rows], " &
                              "SUM(a.total_pages) * 8 AS ReservedKB " &
                              "FROM sys.tables t " &
                              "INNER JOIN sys.partitions p ON p.[object_id] = t.[object_id] AND p.index_id IN (0, 1) " &
                              "INNER JOIN sys.allocation_units a ON a.container_id = p.partition_id " &
                              "GROUP BY t.name " &
                              "ORDER BY ReservedKB DESC, t.name"
        Dim table As DataTable = GetTable(query)
        If table Is Nothing Then Return String.Empty

        Dim sizes As New StringBuilder
        For Each row As DataRow In table.Rows
            sizes.AppendLine(String.Format(GetResource("TableSizeLine"), row("TableName"), row("Rows"), row("ReservedKB")))
        Next
        Return sizes.ToString
    End Function

    ''' <summary>
    ''' Every site, deleted ones too, with their ID, Name and Deleted flag; Nothing when the
    ''' database cannot be reached.
    ''' </summary>
    Public Shared Function GetAllSites() As DataTable
        Return GetTable("SELECT ID, Name, Deleted FROM Site ORDER BY Name")
    End Function

#End Region

#Region "Backup and Restore"

    ''' <summary>
    ''' Today's backup file name, for example Aurora_20250131.kad.
    ''' </summary>
    Private Shared Function BackupFileName(ByVal databaseName As String) As String
        Return String.Format("{0}_{1:yyyyMMdd}{2}", databaseName, Now, BackupExtension)
    End Function

    ''' <summary>
    ''' Writes a full backup of the database into the server's default backup folder, replacing
    ''' today's file. On return command holds the full path of the file and backupLocation its
    ''' folder. A manual backup records its time and status 2 for the agent's caller. Errors reach
    ''' the caller.
    ''' </summary>
    Public Shared Sub BackupDatabase(ByRef command As String, ByRef backupLocation As String, ByVal manual As Boolean)
        command = String.Empty

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException

            Dim fileName As String = BackupFileName(connection.Database)

            ' A file name without a folder goes into the server's default backup folder.
            Using backupCommand As DbCommand = GetNewCommand("DECLARE @Database sysname = DB_NAME(); " &
                                                             "BACKUP DATABASE @Database TO DISK = @File WITH INIT, NAME = @Name", connection, 0)
                backupCommand.Parameters.Add(CreateParameterWithValue("@File", DbDataType.NVarChar, 260, fileName))
                backupCommand.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 128, fileName))
                backupCommand.ExecuteNonQuery()
            End Using

            command = BackupFilePath(connection, fileName)
        End Using

        If String.IsNullOrEmpty(command) Then Throw New ValvivioDatabaseException(GetResource("DatabaseBackupIncomplete"))

        backupLocation = Path.GetDirectoryName(command)

        If manual Then UpdateLastManualDatabaseBackupTime(2)
        SystemTransaction.InsertNew(SystemTransactionType.BackedUp, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, command, Nothing)
    End Sub

    ''' <summary>
    ''' The full path the server wrote the named backup file to, from its backup history; empty
    ''' when there is none.
    ''' </summary>
    Private Shared Function BackupFilePath(ByVal connection As DbConnection, ByVal fileName As String) As String
        Using historyCommand As DbCommand = GetNewCommand("SELECT TOP 1 mf.physical_device_name " &
                                                          "FROM msdb.dbo.backupset bs " &
                                                          "INNER JOIN msdb.dbo.backupmediafamily mf ON mf.media_set_id = bs.media_set_id " &
                                                          "WHERE bs.database_name = DB_NAME() AND bs.name = @Name " &
                                                          "ORDER BY bs.backup_finish_date DESC", connection, 90)
            historyCommand.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 128, fileName))
            Dim path As Object = historyCommand.ExecuteScalar()
            If path Is Nothing OrElse IsDBNull(path) Then Return String.Empty
            Return CStr(path)
        End Using
    End Function

    ''' <summary>
    ''' True when today's backup file already exists on this machine (the server's).
    ''' </summary>
    Public Shared Function BackupFileExists() As Boolean
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Dim filePath As String = BackupFilePath(connection, BackupFileName(connection.Database))
            Return Not String.IsNullOrEmpty(filePath) AndAlso File.Exists(filePath)
        End Using
    End Function

    ''' <summary>
    ''' Deletes this database's backup files older than the given days from the folder of the backup
    ''' just written (backupFile is the path BackupDatabase returned). Runs where the files are.
    ''' </summary>
    Public Shared Sub DeleteDatabaseBackups(ByVal backupFile As String, ByVal days As Integer)
        Dim folder As String = Path.GetDirectoryName(backupFile)
        Dim pattern As String = Path.GetFileNameWithoutExtension(backupFile)
        ' Aurora_20250131 gives Aurora_*.kad.
        pattern = pattern.Substring(0, pattern.LastIndexOf("_"c) + 1) & "*" & BackupExtension
        Dim cutOff As DateTime = DateTime.UtcNow.AddDays(-days)

        For Each oldFile As String In Directory.GetFiles(folder, pattern)
            If File.GetLastWriteTimeUtc(oldFile) < cutOff Then
                File.Delete(oldFile)
                SystemTransaction.InsertNew(SystemTransactionType.BackupDeleted, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, oldFile, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records the manual backup's status (2 done, 3 failed); a finished backup also records its
    ''' time.
    ''' </summary>
    Public Shared Sub UpdateLastManualDatabaseBackupTime(ByVal status As Integer)
        Dim query As String = "UPDATE ScheduledTaskLastRun SET RunStatus = @RunStatus, " &
                              "LastRun = CASE WHEN @RunStatus = 2 THEN GETUTCDATE() ELSE LastRun END " &
                              "WHERE ScheduledTask_ID = @ID"
        ExecuteNonQuery(query, 90, CreateParameterWithValue("@RunStatus", DbDataType.Int, 4, status),
                        CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ManualBackupID))
    End Sub

    ''' <summary>
    ''' The time of the last finished manual backup, in local time; False when there is none.
    ''' </summary>
    Public Shared Function LastManualBackup(ByRef backupDate As Date) As Boolean
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Return False
            Using command As DbCommand = GetNewCommand("SELECT LastRun FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @ID", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ManualBackupID))
                Dim lastRun As Object = command.ExecuteScalar()
                If lastRun Is Nothing OrElse IsDBNull(lastRun) Then Return False
                backupDate = ConvertDateFromUTCDate(CDate(lastRun))
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks the backup file, then replaces the database with it: other connections are closed
    ''' first, and the database is opened to all again afterwards. False, with nothing changed,
    ''' when the server cannot read the file as a backup.
    ''' </summary>
    Public Shared Function Restore(ByVal backupFile As String) As Boolean
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Dim databaseName As String = connection.Database

            Try
                Using verifyCommand As DbCommand = GetNewCommand("RESTORE VERIFYONLY FROM DISK = @File", connection, 0)
                    verifyCommand.Parameters.Add(CreateParameterWithValue("@File", DbDataType.NVarChar, 260, backupFile))
                    verifyCommand.ExecuteNonQuery()
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                Return False
            End Try

            connection.ChangeDatabase("master")

            Dim restoreQuery As String = "DECLARE @sql nvarchar(max) = N'ALTER DATABASE ' + QUOTENAME(@Database) + N' SET SINGLE_USER WITH ROLLBACK IMMEDIATE'; " &
                                         "EXEC sp_executesql @sql; " &
                                         "BEGIN TRY " &
                                         "    RESTORE DATABASE @Database FROM DISK = @File WITH REPLACE; " &
                                         "END TRY " &
                                         "BEGIN CATCH " &
                                         "    SET @sql = N'ALTER DATABASE ' + QUOTENAME(@Database) + N' SET MULTI_USER'; " &
                                         "    EXEC sp_executesql @sql; " &
                                         "    THROW; " &
                                         "END CATCH; " &
                                         "SET @sql = N'ALTER DATABASE ' + QUOTENAME(@Database) + N' SET MULTI_USER'; " &
                                         "EXEC sp_executesql @sql;"
            Using restoreCommand As DbCommand = GetNewCommand(restoreQuery, connection, 0)
                restoreCommand.Parameters.Add(CreateParameterWithValue("@Database", DbDataType.NVarChar, 128, databaseName))
                restoreCommand.Parameters.Add(CreateParameterWithValue("@File", DbDataType.NVarChar, 260, backupFile))
                restoreCommand.ExecuteNonQuery()
            End Using
        End Using

        ' Pooled connections point at the database that was replaced.
        SqlClient.SqlConnection.ClearAllPools()
        SystemTransaction.InsertNew(SystemTransactionType.Restored, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, backupFile, Nothing)
        Return True
    End Function

#End Region

#Region "Compress and Reindex"

    Public Shared Sub ShrinkUsingSQL()
        ExecuteNonQuery("DBCC SHRINKDATABASE (0)", 0)
        SystemTransaction.InsertNew(SystemTransactionType.Compressed, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Empty, Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds every index of every table.
    ''' </summary>
    Public Shared Sub Reindex()
        ExecuteNonQuery("DECLARE @sql nvarchar(max) = N''; " &
                        "SELECT @sql = @sql + N'ALTER INDEX ALL ON ' + QUOTENAME(SCHEMA_NAME(schema_id)) + N'.' + QUOTENAME(name) + N' REBUILD; ' FROM sys.tables; " &
                        "EXEC sp_executesql @sql;", 0)
        SystemTransaction.InsertNew(SystemTransactionType.Reindexed, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Empty, Nothing)
    End Sub

#End Region

#Region "Purge"

    ''' <summary>
    ''' Removes every transaction.
    ''' </summary>
    Public Shared Sub Purge()
        ExecuteNonQuery("DELETE FROM Alarm", 0)
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Empty, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the transactions older than the given number of days.
    ''' </summary>
    Public Shared Sub Purge(ByVal olderThan As DateRange)
        ExecuteNonQuery("DELETE FROM Alarm WHERE [DateTime] < DATEADD(DAY, -@Days, GETUTCDATE())", 0,
                        CreateParameterWithValue("@Days", DbDataType.Int, 4, CInt(olderThan)))
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, GetEnumResource(olderThan.ToString), Nothing)
    End Sub

    ''' <summary>
    ''' Removes the transactions of the given sites, of the given types only when any are given and
    ''' between the two local times unless allDates; with the options, also the sites' system log
    ''' entries of that time and their people's last-seen records, and compresses the database.
    ''' </summary>
    Public Shared Sub Purge(ByVal sites As List(Of Guid), ByVal siteNames As String, ByVal transactionTypes As List(Of TransactionType),
                            ByVal allDates As Boolean, ByVal fromDate As Date, ByVal toDate As Date,
                            ByVal removeSystemLogs As Boolean, ByVal compress As Boolean, ByVal removePersonLastSeen As Boolean)
        If sites Is Nothing OrElse sites.Count = 0 Then Exit Sub

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException

            Using command As DbCommand = GetNewCommand(0)
                command.Connection = connection
                Dim siteFilter As String = InList(command, "@Site", DbDataType.UniqueIdentifier, sites.Cast(Of Object))
                Dim dateFilter As String = String.Empty
                If Not allDates Then
                    command.Parameters.Add(CreateParameterWithValue("@From", DbDataType.DateTime, 8, ConvertDateToUTCDate(fromDate)))
                    command.Parameters.Add(CreateParameterWithValue("@To", DbDataType.DateTime, 8, ConvertDateToUTCDate(toDate)))
                    dateFilter = " AND [DateTime] BETWEEN @From AND @To"
                End If

                Dim query As New StringBuilder("DELETE FROM Alarm WHERE Site_ID IN (" & siteFilter & ")" & dateFilter)
                If transactionTypes IsNot Nothing AndAlso transactionTypes.Count > 0 Then
                    query.Append(" AND TransType IN (" & InList(command, "@Type", DbDataType.Int, transactionTypes.Select(Function(t) CObj(CInt(t)))) & ")")
                End If
                query.Append("; ")

                If removeSystemLogs Then
                    Dim logFilter As String = "Site_ID IN (" & siteFilter & ")" & dateFilter.Replace("[DateTime]", "TransactionDate")
                    query.Append("DELETE FROM SystemTransactionItems WHERE SystemTransaction_ID IN (SELECT ID FROM SystemTransaction WHERE " & logFilter & "); ")
                    query.Append("DELETE FROM SystemTransaction WHERE " & logFilter & "; ")
                End If
                If removePersonLastSeen Then
                    query.Append("DELETE FROM PersonLastSeen WHERE Site_ID IN (" & siteFilter & ");")
                End If

                command.CommandText = query.ToString
                command.ExecuteNonQuery()
            End Using
        End Using

        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, siteNames, Nothing)

        If compress Then ShrinkUsingSQL()
    End Sub

    ''' <summary>
    ''' Removes every system log entry.
    ''' </summary>
    Public Shared Sub PurgeSystemLog()
        ExecuteNonQuery("DELETE FROM SystemTransactionItems; DELETE FROM SystemTransaction;", 0)
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Empty, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the system log entries older than the given number of days.
    ''' </summary>
    Public Shared Sub PurgeSystemLog(ByVal olderThan As DateRange)
        ExecuteNonQuery("DELETE FROM SystemTransactionItems WHERE SystemTransaction_ID IN (SELECT ID FROM SystemTransaction WHERE TransactionDate < DATEADD(DAY, -@Days, GETUTCDATE())); " &
                        "DELETE FROM SystemTransaction WHERE TransactionDate < DATEADD(DAY, -@Days, GETUTCDATE());", 0,
                        CreateParameterWithValue("@Days", DbDataType.Int, 4, CInt(olderThan)))
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, GetEnumResource(olderThan.ToString), Nothing)
    End Sub

    ''' <summary>
    ''' Removes the visits that ended (or, without a departure, began) more than the given number
    ''' of days ago, with their people links.
    ''' </summary>
    Public Shared Sub PurgeVisits(ByVal olderThan As DateRange)
        Dim oldVisits As String = "SELECT ID FROM Visit WHERE ISNULL(Departure, Arrival) < DATEADD(DAY, -@Days, GETUTCDATE())"
        ExecuteNonQuery("DELETE FROM PeopleByVisit WHERE Visit_ID IN (" & oldVisits & "); " &
                        "DELETE FROM Visit WHERE ID IN (" & oldVisits & ");", 0,
                        CreateParameterWithValue("@Days", DbDataType.Int, 4, CInt(olderThan)))
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Visit, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, GetEnumResource(olderThan.ToString), Nothing)
    End Sub

    ''' <summary>
    ''' Removes the panel packages still waiting to be sent or in progress.
    ''' </summary>
    Public Shared Sub PurgeServerPackages()
        ExecuteNonQuery("DELETE FROM ServerPackage WHERE [Status] IN (@New, @Processing)", 0,
                        CreateParameterWithValue("@New", DbDataType.Int, 4, CInt(PackageStatus.NewPackage)),
                        CreateParameterWithValue("@Processing", DbDataType.Int, 4, CInt(PackageStatus.Processing)))
    End Sub

    ''' <summary>
    ''' The tables whose rows are only marked deleted.
    ''' </summary>
    Private Shared ReadOnly TablesWithDeletedFlag As String() = {"AuxiliaryOutput", "Bank", "Credential", "Door", "DoorGroup", "ECU", "EPlexDoor", "Floor", "Group",
                                                                  "Holiday", "Input", "IntrusionArea", "IntrusionPartition", "IntrusionUser", "IntrusionZone", "IOCB",
                                                                  "Panel", "Person", "Reader", "Schedule", "Site", "TimeZone", "ValvivioPrincipal", "VideoDevice", "Visit"}

    ''' <summary>
    ''' Removes every row marked deleted.
    ''' </summary>
    Public Shared Sub PurgeDeleted()
        Dim query As New StringBuilder
        For Each tableName As String In TablesWithDeletedFlag
            query.AppendFormat("DELETE FROM [{0}] WHERE Deleted = 1; ", tableName)
        Next
        ExecuteNonQuery(query.ToString, 0)
        SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Database, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Empty, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the E-Plex operations that have finished (any status but created or pending).
    ''' </summary>
    Public Shared Sub PurgeEPlexOperations()
        If Not DatabaseState.CanConnect Then Exit Sub

        Dim finished As String = "SELECT TransactionRequestID FROM TransactionDevice WHERE TRANSACTIONSTATUSID NOT IN (@Created, @Pending, @PendingToClient, @PendingToHub, @PendingToLock, @PendingToSubPub)"
        ExecuteNonQuery("DELETE FROM TRANSACTIONS WHERE TransactionRequestID IN (" & finished & "); " &
                        "DELETE FROM TransactionRequest WHERE TransactionRequestID IN (" & finished & "); " &
                        "DELETE FROM TransactionDevice WHERE TRANSACTIONSTATUSID NOT IN (@Created, @Pending, @PendingToClient, @PendingToHub, @PendingToLock, @PendingToSubPub);", 90,
                        CreateParameterWithValue("@Created", DbDataType.Int, 4, CInt(EPlexOperationStatus.Created)),
                        CreateParameterWithValue("@Pending", DbDataType.Int, 4, CInt(EPlexOperationStatus.Pending)),
                        CreateParameterWithValue("@PendingToClient", DbDataType.Int, 4, CInt(EPlexOperationStatus.PendingToClient)),
                        CreateParameterWithValue("@PendingToHub", DbDataType.Int, 4, CInt(EPlexOperationStatus.PendingToHub)),
                        CreateParameterWithValue("@PendingToLock", DbDataType.Int, 4, CInt(EPlexOperationStatus.PendingToLock)),
                        CreateParameterWithValue("@PendingToSubPub", DbDataType.Int, 4, CInt(EPlexOperationStatus.PendingToSubPub)))
    End Sub

    ''' <summary>
    ''' The first and last transaction time of the given sites, in local time; both stay as they
    ''' are when the sites have none.
    ''' </summary>
    Public Shared Sub CalculateTransactionDates(ByVal sites As List(Of Guid), ByRef firstTransaction As Date, ByRef lastTransaction As Date)
        If sites Is Nothing OrElse sites.Count = 0 Then Exit Sub
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using command As DbCommand = GetNewCommand(0)
                command.Connection = connection
                command.CommandText = "SELECT MIN([DateTime]) AS FirstTransaction, MAX([DateTime]) AS LastTransaction FROM Alarm WHERE Site_ID IN (" &
                                      InList(command, "@Site", DbDataType.UniqueIdentifier, sites.Cast(Of Object)) & ")"
                Using reader As DbDataReader = command.ExecuteReader()
                    If reader.Read() AndAlso Not IsDBNull(reader("FirstTransaction")) Then
                        firstTransaction = ConvertDateFromUTCDate(CDate(reader("FirstTransaction")))
                        lastTransaction = ConvertDateFromUTCDate(CDate(reader("LastTransaction")))
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The number of transactions per local day and site of the given sites, in a table named
    ''' DailyCount with the columns DailyCount, Day, Month, Year and Site, in that order.
    ''' </summary>
    Public Shared Function DailyCounts(ByVal sites As List(Of Guid)) As DataSet
        Dim result As New DataSet
        result.Tables.Add("DailyCount")
        If sites Is Nothing OrElse sites.Count = 0 Then Return result

        ' The server's offset from UTC turns the stored UTC times into local days.
        Dim offsetMinutes As Integer = CInt(Math.Round((Now - DateTime.UtcNow).TotalMinutes))

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using command As DbCommand = GetNewCommand(0)
                command.Connection = connection
                command.Parameters.Add(CreateParameterWithValue("@Offset", DbDataType.Int, 4, offsetMinutes))
                command.CommandText = "SELECT COUNT(*) AS DailyCount, DAY(d.LocalTime) AS [Day], MONTH(d.LocalTime) AS [Month], YEAR(d.LocalTime) AS [Year], Site.Name AS Site " &
                                      "FROM (SELECT Site_ID, DATEADD(MINUTE, @Offset, [DateTime]) AS LocalTime FROM Alarm WHERE Site_ID IN (" &
                                      InList(command, "@Site", DbDataType.UniqueIdentifier, sites.Cast(Of Object)) & ")) d " &
                                      "INNER JOIN Site ON Site.ID = d.Site_ID " &
                                      "GROUP BY YEAR(d.LocalTime), MONTH(d.LocalTime), DAY(d.LocalTime), Site.Name " &
                                      "ORDER BY Site.Name, [Year], [Month], [Day]"
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 0)
                    adapter.Fill(result.Tables("DailyCount"))
                End Using
            End Using
        End Using
        Return result
    End Function

#End Region

#Region "Photos"

    ''' <summary>
    ''' The IDs, contents and extensions of the images larger than the given number of bytes.
    ''' </summary>
    Public Shared Function GetImagesLargerThan(ByVal size As Integer) As DataTable
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using command As DbCommand = GetNewCommand("SELECT ID, Contents, Extension FROM ValvivioImage WHERE DATALENGTH(Contents) > @Size", connection, 0)
                command.Parameters.Add(CreateParameterWithValue("@Size", DbDataType.Int, 4, size))
                Dim table As New DataTable
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, 0)
                    adapter.Fill(table)
                End Using
                Return table
            End Using
        End Using
    End Function

    Public Shared Sub UpdateImageContents(ByVal id As Guid, ByVal contents As Byte())
        ExecuteNonQuery("UPDATE ValvivioImage SET Contents = @Contents WHERE ID = @ID", 90,
                        CreateParameterWithValue("@Contents", DbDataType.Image, contents.Length, contents),
                        CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
    End Sub

#End Region

#Region "Logins"

    ''' <summary>
    ''' Creates a server login for the Windows account and makes it a system administrator (the
    ''' edition upgrade needs one). False when the server refuses.
    ''' </summary>
    Public Shared Function AddDatabaseUser(ByVal windowsAccount As String) As Boolean
        Return TryExecute("IF SUSER_ID(@Login) IS NULL BEGIN " &
                          "    DECLARE @sql nvarchar(max) = N'CREATE LOGIN ' + QUOTENAME(@Login) + N' FROM WINDOWS'; " &
                          "    EXEC sp_executesql @sql; " &
                          "END; " &
                          "EXEC sp_addsrvrolemember @Login, N'sysadmin';", windowsAccount)
    End Function

    ''' <summary>
    ''' Drops the Windows account's server login again. False when the server refuses.
    ''' </summary>
    Public Shared Function RemoveDatabaseUser(ByVal windowsAccount As String) As Boolean
        Return TryExecute("IF SUSER_ID(@Login) IS NOT NULL BEGIN " &
                          "    DECLARE @sql nvarchar(max) = N'DROP LOGIN ' + QUOTENAME(@Login); " &
                          "    EXEC sp_executesql @sql; " &
                          "END;", windowsAccount)
    End Function

    Private Shared Function TryExecute(ByVal query As String, ByVal login As String) As Boolean
        Try
            ExecuteNonQuery(query, 90, CreateParameterWithValue("@Login", DbDataType.NVarChar, 128, login))
            Return True
        Catch ex As SqlClient.SqlException
            ErrorManagement.LogError(ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Adds one parameter per value (@Site0, @Site1, ...) and returns their names for an IN list.
    ''' </summary>
    Private Shared Function InList(ByVal command As DbCommand, ByVal prefix As String, ByVal type As DbDataType, ByVal values As IEnumerable(Of Object)) As String
        Dim names As New List(Of String)
        For Each value As Object In values
            Dim name As String = prefix & names.Count.ToString
            command.Parameters.Add(CreateParameterWithValue(name, type, value))
            names.Add(name)
        Next
        Return String.Join(", ", names)
    End Function

    ''' <summary>
    ''' Runs the statement on a connection without the edition check. Errors reach the caller; a
    ''' connection that cannot be opened throws ValvivioDatabaseConnectionLostException.
    ''' </summary>
    Private Shared Sub ExecuteNonQuery(ByVal query As String, ByVal timeout As Integer, ByVal ParamArray parameters() As DbParameter)
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using command As DbCommand = GetNewCommand(query, connection, timeout)
                command.Parameters.AddRange(parameters)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The first value of the query, or Nothing when the database cannot be reached or the server
    ''' cannot answer it (the error is logged).
    ''' </summary>
    Private Shared Function ExecuteScalar(ByVal query As String) As Object
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Return Nothing
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Try
                    Return command.ExecuteScalar()
                Catch ex As SqlClient.SqlException
                    ErrorManagement.LogError(ex.ToString)
                    Return Nothing
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The rows of the query, or Nothing when the database cannot be reached.
    ''' </summary>
    Private Shared Function GetTable(ByVal query As String) As DataTable
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Return Nothing
            Dim table As New DataTable
            Using adapter As DbDataAdapter = GetNewDataAdapter(query, connection, 90)
                adapter.Fill(table)
            End Using
            Return table
        End Using
    End Function

#End Region

End Class
End Namespace
