/*
 * Declares the SQL Server database contract. It covers connection details and checks, backup,
 * restore, log cleanup, purge settings and runs, a weekly backup, and the database version. Some
 * members take a ulong session ticket and others take a CSessionAuthenticationInfo, so the caller
 * needs the matching one for each call. VerifySqlConnection and VerifySqlStartupConnection take
 * neither.
 */
using System;

using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.GEN.Tools.EVVETIATools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    public interface IEPLEXSqlDbManager
    {
        string GetSqlServerName(ulong ulSessionTicket);
        string GetDatabaseName(ulong ulSessionTicket);
        string GetSqlUserName(ulong ulSessionTicket);
        /// <summary>
        /// secondsTimeout bounds the check in seconds.
        /// </summary>
        bool VerifySqlConnection(int secondsTimeout);
        bool VerifySqlStartupConnection();
        string GetSqlDirectory(SQLServerType SqlServerType, ulong ulSessionTicket);
        bool KillActiveConnections(string db, ulong ulSessionTicket);

        bool BackupDatabase(string bkpFile, CSessionAuthenticationInfo SessionAuthenticationInfo);
        bool RestoreDatabase(string db, string restoreFile, SQLServerType SqlServerType, CSessionAuthenticationInfo SessionAuthenticationInfo);
        /// <summary>
        /// Same as the overload above plus clearPool, a flag about the connection pool.
        /// </summary>
        bool RestoreDatabase(string db, string restoreFile, SQLServerType SqlServerType, CSessionAuthenticationInfo SessionAuthenticationInfo, bool clearPool);
        bool CleanupDbLogFile(string db, SQLServerType SqlServerType, CSessionAuthenticationInfo SessionAuthenticationInfo);

        //Purge
        int GetPurgeFrequency(ref PurgeFrequencyUnits pfu, UInt64 ulSessionTicket);
        bool SetPurgeFrequency(int noUnits, PurgeFrequencyUnits pfu, UInt64 ulSessionTicket);
        /// <summary>
        /// ExecutePurge is keyed by a session ticket, while PurgeTransactions and PurgeAlarms take
        /// session info; all three take a month count.
        /// </summary>
        bool ExecutePurge(int noMonths, UInt64 ulSessionTicket);
        bool PurgeTransactions(int noMonths, CSessionAuthenticationInfo SessionAuthenticationInfo);
        DateTime GetActiveTimeBackupKeepLastWeek(UInt64 ulsessionTicket);
        bool SetActiveTimeBackupKeepLastWeek(DateTime activeTime, UInt64 ulsessionTicket);
        /// <summary>
        /// iCmdTimeOut is passed through for the backup command, along with the backup location.
        /// </summary>
        bool ExecuteBackupKeepLastWeek(string bkpLocation, UInt64 ulSessionTicket, int iCmdTimeOut);

        //Database
        string GetDatabaseVersion(UInt64 ulSessionTicket);
        bool PurgeAlarms(int noMonths, CSessionAuthenticationInfo SessionAuthenticationInfo);
    }
}
