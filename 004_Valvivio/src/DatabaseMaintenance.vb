Imports Valvivio.Enums

''' <summary>
''' The database maintenance jobs of the client's maintenance page and the maintenance program:
''' backup and restore, compress and reindex, purges, photo reduction, the temporary login of an
''' edition upgrade, and the server facts they show. The work is done by DAL.DatabaseMaintenance.
''' </summary>
Public Class DatabaseMaintenance

#Region "Server"

    Public Function IsLocalServer() As Boolean
        Return DAL.DatabaseMaintenance.IsLocalServer()
    End Function

    Public Function IsSQLServerExpress() As Boolean
        Return DAL.DatabaseMaintenance.IsSQLServerExpress()
    End Function

    ''' <summary>
    ''' The database version, or an empty string when it cannot be read.
    ''' </summary>
    Public Function DatabaseVersion() As String
        Return DAL.DatabaseMaintenance.DatabaseVersion()
    End Function

    ''' <summary>
    ''' Total size in GB, with the data files' size and the space in use; -1 when unknown.
    ''' </summary>
    Public Function DatabaseSize(ByRef gbLimit As Double, ByRef gbUsed As Double) As Double
        Return DAL.DatabaseMaintenance.DatabaseSize(gbLimit, gbUsed)
    End Function

    ''' <summary>
    ''' One line per table with its rows and size, largest first; empty when it cannot be read.
    ''' </summary>
    Public Function GetTableSizes() As String
        Return DAL.DatabaseMaintenance.GetTableSizes()
    End Function

    Public Function GetAllSites() As DataTable
        Return DAL.DatabaseMaintenance.GetAllSites()
    End Function

    ''' <summary>
    ''' The server and database the program is connected to, as the connection setting names them.
    ''' </summary>
    Public Shared Function DatabaseLocation() As String
        Dim builder As New SqlClient.SqlConnectionStringBuilder(ApplicationSettings.ConnectionString)
        Return String.Format("{0} ({1})", builder.DataSource, builder.InitialCatalog)
    End Function

    ''' <summary>
    ''' True when the database is newer than this library (its major.minor version is higher),
    ''' False when it is not, Nothing when the version cannot be read.
    ''' </summary>
    Public Shared Function BaseClassLibraryIsOutOfDate() As Boolean?
        Dim stored As Version = Nothing
        If Not Version.TryParse(DAL.DatabaseMaintenance.DatabaseVersion(), stored) Then Return Nothing
        Dim library As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return New Version(stored.Major, stored.Minor) > New Version(library.Major, library.Minor)
    End Function

#End Region

#Region "Backup and Restore"

    ''' <summary>
    ''' True when today's backup file exists already.
    ''' </summary>
    Public ReadOnly Property BackupFileExists() As Boolean
        Get
            Try
                Return DAL.DatabaseMaintenance.BackupFileExists()
            Catch ex As Exception When Not TypeOf ex Is ValvivioDatabaseException
                ErrorManagement.LogError(ex.ToString)
                Throw New ValvivioDatabaseException(Utils.GetResource("DatabaseBackupFailed"), ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes a full backup; on return backupLocation is the folder and backupFileName the file.
    ''' Failures come as ValvivioDatabaseException.
    ''' </summary>
    Public Sub Backup(ByRef backupLocation As String, ByRef backupFileName As String, ByVal manual As Boolean)
        Dim backupFile As String = String.Empty
        Try
            DAL.DatabaseMaintenance.BackupDatabase(backupFile, backupLocation, manual)
        Catch ex As Exception When Not TypeOf ex Is ValvivioDatabaseException
            ErrorManagement.LogError(ex.ToString)
            If manual Then DAL.DatabaseMaintenance.UpdateLastManualDatabaseBackupTime(3)
            Throw New ValvivioDatabaseException(Utils.GetResource("DatabaseBackupFailed"), ex)
        End Try
        backupFileName = IO.Path.GetFileName(backupFile)
    End Sub

    ''' <summary>
    ''' The time of the last finished manual backup; False when there is none.
    ''' </summary>
    Public Function LastManualBackup(ByRef backupDate As Date) As Boolean
        Return DAL.DatabaseMaintenance.LastManualBackup(backupDate)
    End Function

    ''' <summary>
    ''' Replaces the database with the backup file. False when the file is no readable backup;
    ''' other failures come as ValvivioDatabaseException.
    ''' </summary>
    Public Function Restore(ByVal backupFile As String) As Boolean
        Try
            Return DAL.DatabaseMaintenance.Restore(backupFile)
        Catch ex As Exception When Not TypeOf ex Is ValvivioDatabaseException
            ErrorManagement.LogError(ex.ToString)
            Throw New ValvivioDatabaseException(ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Compress and Reindex"

    Public Sub ShrinkUsingSQL()
        DAL.DatabaseMaintenance.ShrinkUsingSQL()
    End Sub

    Public Sub Reindex()
        DAL.DatabaseMaintenance.Reindex()
    End Sub

#End Region

#Region "Purge"

    ''' <summary>
    ''' Removes every transaction.
    ''' </summary>
    Public Sub Purge()
        DAL.DatabaseMaintenance.Purge()
    End Sub

    ''' <summary>
    ''' Removes the selected sites' transactions (of the given types, or all when none are given;
    ''' between the dates unless allDates) and, as chosen, their system log entries and last-seen
    ''' records, then compresses the database if asked. siteNames goes into the system log.
    ''' </summary>
    Public Sub Purge(ByVal sites As List(Of Guid), ByVal siteNames As String, ByVal transactionTypes As List(Of TransactionType),
                     ByVal allDates As Boolean?, ByVal fromDate As Date, ByVal toDate As Date,
                     ByVal removeSystemLogs As Boolean?, ByVal compress As Boolean?, ByVal removePersonLastSeen As Boolean?)
        DAL.DatabaseMaintenance.Purge(sites, siteNames, transactionTypes, allDates.GetValueOrDefault, fromDate, toDate,
                                      removeSystemLogs.GetValueOrDefault, compress.GetValueOrDefault, removePersonLastSeen.GetValueOrDefault)
    End Sub

    Public Sub PurgeSystemLog()
        DAL.DatabaseMaintenance.PurgeSystemLog()
    End Sub

    Public Sub PurgeDeleted()
        DAL.DatabaseMaintenance.PurgeDeleted()
    End Sub

    Public Sub PurgeServerPackages()
        DAL.DatabaseMaintenance.PurgeServerPackages()
    End Sub

    Public Sub CalculateTransactionDates(ByVal sites As List(Of Guid), ByRef firstTransaction As Date, ByRef lastTransaction As Date)
        DAL.DatabaseMaintenance.CalculateTransactionDates(sites, firstTransaction, lastTransaction)
    End Sub

    ''' <summary>
    ''' Transactions per day and site, in the table DailyCount (DailyCount, Day, Month, Year, Site).
    ''' </summary>
    Public Function DailyCounts(ByVal sites As List(Of Guid)) As DataSet
        Return DAL.DatabaseMaintenance.DailyCounts(sites)
    End Function

#End Region

#Region "Photos"

    ''' <summary>
    ''' Reduces every stored image larger than originalSize bytes to at most targetSize bytes and
    ''' returns how many were reduced.
    ''' </summary>
    Public Function ResizeImages(ByVal originalSize As Integer, ByVal targetSize As Integer) As Integer
        Dim reduced As Integer = 0
        For Each row As DataRow In DAL.DatabaseMaintenance.GetImagesLargerThan(originalSize).Rows
            Dim imageFormat As Drawing.Imaging.ImageFormat = ValvivioImage.GetImageFormat(CType(row("Extension"), ImageExtension))
            Dim contents As Byte() = ValvivioImage.ResizeImage(CType(row("Contents"), Byte()), targetSize, If(imageFormat, Drawing.Imaging.ImageFormat.Jpeg))
            If contents IsNot Nothing Then
                DAL.DatabaseMaintenance.UpdateImageContents(CType(row("ID"), Guid), contents)
                reduced += 1
            End If
        Next
        Return reduced
    End Function

#End Region

#Region "Logins"

    ''' <summary>
    ''' A server login with administrator rights for the Windows account, for the edition upgrade.
    ''' </summary>
    Public Function AddDatabaseUser(ByVal windowsAccount As String) As Boolean
        Return DAL.DatabaseMaintenance.AddDatabaseUser(windowsAccount)
    End Function

    Public Function RemoveDatabaseUser(ByVal windowsAccount As String) As Boolean
        Return DAL.DatabaseMaintenance.RemoveDatabaseUser(windowsAccount)
    End Function

#End Region

End Class
