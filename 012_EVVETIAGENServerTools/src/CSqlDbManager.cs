/***** Using *****/
using System;
using System.Data;
using System.Data.SqlClient;

using System.Resources;

/***** Using Own Libraries *****/
using EVVETIA.GEN.Tools;
using EVVETIA.GEN.Server.Tools;
using EVVETIA.GEN.Server.Security;

namespace EVVETIA.GEN.Server.Tools
{
    /// <summary>
    /// Every public method checks the session ticket with MonitoringManager, then calls one
    /// SqlServices or EvvetiaTools routine inside a try block, with two exceptions: the two Verify
    /// methods take no ticket, and the bare catch in GetPurgeFrequencyByDayOrMonth logs nothing.
    /// The rest log any exception through LogEvent. All of them turn a failure into a neutral
    /// result (false, an empty string, SQLServerType.Other, 0 or DateTime.Now), so callers see
    /// return values rather than exceptions.
    /// </summary>
    public class CSqlDbManager : CMarshalByRefObjectBase
	{
        #region Methods.Public
        /// <summary>
        /// Holds no fields. Every member either delegates to static helpers or builds its own local
        /// SqlCommand, so separate instances behave identically.
        /// </summary>
        public CSqlDbManager()
        {
        }

        public EVVETIATools.SQLServerType GetSqlServerType(ulong ulSessionTicket)
        {
            // Other is the answer for an invalid ticket, for a failed lookup and for a server that
            // really is of type Other, so a caller cannot tell these cases apart from the result
            // alone.
            EVVETIATools.SQLServerType sqlServerType = EVVETIATools.SQLServerType.Other;

            // A rejected ticket returns at once without writing a log entry, unlike a lookup that
            // throws.
            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return sqlServerType;

            try
            {
                // An exception here leaves the result at Other and logs only the exception
                // message, not the stack trace.
                sqlServerType = SqlServices.GetSqlServerType();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetSqlServerType failed: " + e.Message);
                sqlServerType = EVVETIATools.SQLServerType.Other;
            }

            return sqlServerType;
        }

        public string GetSqlServerName(ulong ulSessionTicket)
        {
            // An empty string is returned both for a rejected ticket and for a lookup that threw,
            // so callers have to treat an empty name as "not available".
            string sqlServerName = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return sqlServerName;

            try
            {
                sqlServerName = SqlServices.GetSqlServerName();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetSqlServerName failed: " + e.Message);
            }

            return sqlServerName;
        }

        public string GetDatabaseName(ulong ulSessionTicket)
        {
            string databaseName = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return databaseName;

            try
            {
				// The name resolved here is also the target database for CreateBackupJob,
				// CreateJobBackupKeepLastWeek, CreateJobPurgeTransactions and the short
				// UpdateDatabase overload, each of which calls this method with the same ticket.
				databaseName = SqlServices .GetDbName();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetDatabaseName failed: " + e.Message);
            }

            return databaseName;
        }

        public string GetSqlUserName(ulong ulSessionTicket)
        {
            string userName = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return userName;

            try
            {
                // This user name is forwarded into the backup and purge job statements built
                // further down.
                userName = SqlServices.GetSqlUserName();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetSqlUserName failed: " + e.Message);
            }

            return userName;
        }

        public string GetSqlUserPassword(ulong ulSessionTicket)
        {
            string userPassword = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return userPassword;

            try
            {
                // On failure the caller gets an empty string, and the exception text goes only to
                // the log.
                userPassword = SqlServices.GetSqlUserPassword();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetSqlUserPassword failed: " + e.Message);
            }

            return userPassword;
        }

        /// <summary>
        /// Unlike most members, this check takes no session ticket, so it can be called without
        /// one. secondsTimeout is passed unchanged to SqlServices.
        /// </summary>
        public bool VerifySqlConnection(int secondsTimeout)
        {
            bool bSuccess = false;

            try
            {
                // The SqlServices result is copied only when true. An exception logs the whole
                // exception object, not just its message, and yields false.
                if (SqlServices.VerifySqlConnection(secondsTimeout))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("Cannot connect to SQL Server.", e);
            }
            
            return bSuccess;
        }

        /// <summary>
        /// Works like VerifySqlConnection but takes no timeout from the caller; any timeout used is
        /// the one chosen inside SqlServices.
        /// </summary>
        public bool VerifySqlStartupConnection()
        {
            bool bSuccess = false;

            try
            {
                if (SqlServices.VerifySqlStartupConnection())
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("Cannot connect to SQL Server.", e);
            }

            return bSuccess;
        }

        /// <summary>
        /// The returned directory is the base that CreateJobBackupKeepLastWeek extends with
        /// "\BACKUP". An empty result there produces just "\BACKUP".
        /// </summary>
        public string GetSqlDirectory(EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket)
        {
            string sqldir = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return sqldir;

            try
            {
                sqldir = SqlServices.GetSqlDirectory(SqlServerType);
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetSqlDirectory failed: " + e.Message);
            }

            return sqldir;
        }

        /// <summary>
        /// false covers three cases: a rejected ticket, a database that is reported missing, and an
        /// exception while checking.
        /// </summary>
        public bool DatabaseExists(string db, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.DatabaseExists(db))
                    bSuccess = true;                                
            }
            catch (Exception e)
            {
                LogEvent.LogError("DatabaseExists failed: " + e.Message);
            }
            return bSuccess;
        }

        public bool CreateDatabase(string db, string datFile, string logFile, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // A false return from SqlServices and a thrown exception both give false here, but
                // only the exception leaves a log entry.
                if (SqlServices.CreateDatabase(db, datFile, logFile))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("CreateDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        public bool DeleteDatabase(string db, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.DeleteDatabase(db))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("DeleteDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// db and bkpFile are passed to SqlServices unchanged; no path checks happen in this class.
        /// </summary>
        public bool BackupDatabase(string db, string bkpFile, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.BackupDatabase(db, bkpFile))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("BackupDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// This is the shortest restore overload. It chains to the five-argument one with clearPool
        /// false, and that overload performs the ticket check.
        /// </summary>
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket)
        {
            // Set the clearPool parameter to 'false' by default
            return RestoreDatabase(db, restoreFile, SqlServerType, ulSessionTicket, false);
        }

        /// <summary>
        /// clearPool is handed to SqlServices.RestoreDatabase. The command timeout is left to
        /// SqlServices here, while the next overload lets the caller pass iCmdTimeOut.
        /// </summary>
        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket, bool clearPool)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.RestoreDatabase(db, restoreFile, SqlServerType, clearPool))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("RestoreDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        public bool RestoreDatabase(string db, string restoreFile, EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket, bool clearPool, int iCmdTimeOut)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // This call is identical to the previous overload except that iCmdTimeOut is
                // forwarded, which selects the SqlServices overload that accepts a command
                // timeout.
                if (SqlServices.RestoreDatabase(db, restoreFile, SqlServerType, clearPool, iCmdTimeOut))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("RestoreDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        public bool KillActiveConnections(string db, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // false is also returned when SqlServices reports without throwing that the
                // connections were not ended.
                if (SqlServices.KillActiveConnections(db))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("KillActiveConnections failed: " + e.Message);
            }

            return bSuccess;
        }

        public bool AttachDatabase(string db, EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // Like GetSqlDirectory, attaching takes the server type; DetachDatabase below
                // needs only the database name.
                if (SqlServices.AttachDatabase(db, SqlServerType))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("AttachDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        public bool DetachDatabase(string db, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.DetachDatabase(db))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("DetachDatabase failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// Two overloads exist. This one forwards the server type to SqlServices, and the one below
        /// calls the single-argument SqlServices.CleanupDbLogFile.
        /// </summary>
        public bool CleanupDbLogFile(string db, EVVETIATools.SQLServerType SqlServerType, ulong ulSessionTicket)
        {
            bool bSuccess = false; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.CleanupDbLogFile(db, SqlServerType))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("CleanupDbLogFile failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// Alternate CleanupDbLogFile method
        /// </summary>
        public bool CleanupDbLogFile(string db, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // The result and logging follow the same rules as the server-type overload above;
                // only the SqlServices overload differs.
                if (SqlServices.CleanupDbLogFile(db))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("CleanupDbLogFile failed: " + e.Message);
            }

            return bSuccess;
        }

        public string GetLastScheduleInfo(ulong ulSessionTicket)
        {
            // An empty string is the result for a rejected ticket, for no matching row and for a
            // query error alike.
            string SchedInfo = "";

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return SchedInfo;

            // This empty DataSet is replaced by the one GetDataSet returns. If GetDataSet throws,
            // the finally block disposes this original instance instead.
            DataSet ds = new DataSet();
            // TOP 1 with ORDER BY TRANSACTDATE DESC selects the newest TRANSACTIONS row with the
            // fixed OPERATIONID and TRANSSTATUSID values, so the result has zero or one row.
            string sqlSelectStat = "SELECT TOP 1 TRANSACTDATE, MOREINFO FROM TRANSACTIONS WHERE (OPERATIONID = 141) AND (TRANSSTATUSID = 0) ORDER BY TRANSACTDATE DESC";

            try
            {
                ds = SqlServices.GetDataSet(sqlSelectStat);

                if (ds.Tables[0].Rows.Count == 1)
                    SchedInfo = ds.Tables[0].Rows[0]["TRANSACTDATE"].ToString() + " - " + ds.Tables[0].Rows[0]["MOREINFO"].ToString();
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetLastScheduleInfo failed: " + e.Message);
            }
            finally
            {
                // The DataSet is disposed on every path; only the composed string leaves the
                // method.
                ds.Dispose();
            }

            return SchedInfo;
        }

        /// <summary>
        /// All schedule arguments are passed unchanged to the spCreateJobBackup stored procedure;
        /// scheduleType, occursEvery, daysInWeek and dayInMonth get no range checks here.
        /// </summary>
        public bool CreateBackupJob(string jobName, string scheduleName, int scheduleType, string bkpFile, string activeStartDate, string activeStartTime, int occursEvery, int daysInWeek, int dayInMonth, string activeEndDate, string activeEndTime, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            // This SqlCommand is not executed in this method. It only collects the parameters that
            // LoadSqlParameters hands to ExecuteStoredProc, and the finally block disposes it.
            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                // The 4-byte int return-value parameter is added first, ahead of the input
                // parameters.
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte) (0), (System.Byte) (0), "", DataRowVersion.Current, null));
                // GetDatabaseName and GetSqlUserName validate the same ticket again. If either
                // lookup fails, it returns an empty string, and that empty value is sent to the
                // procedure instead of stopping the call.
                _DbCommand.Parameters.Add(new SqlParameter("@dbName", GetDatabaseName(ulSessionTicket)));
                _DbCommand.Parameters.Add(new SqlParameter("@userName", GetSqlUserName(ulSessionTicket)));
                _DbCommand.Parameters.Add(new SqlParameter("@jobName", jobName));
                _DbCommand.Parameters.Add(new SqlParameter("@schName", scheduleName));
                _DbCommand.Parameters.Add(new SqlParameter("@schType", scheduleType));
                _DbCommand.Parameters.Add(new SqlParameter("@bkpLocation", bkpFile));
                _DbCommand.Parameters.Add(new SqlParameter("@activeStartDate", activeStartDate));
                _DbCommand.Parameters.Add(new SqlParameter("@activeStartTime", activeStartTime));
                _DbCommand.Parameters.Add(new SqlParameter("@occursEvery", occursEvery));
                _DbCommand.Parameters.Add(new SqlParameter("@daysInWeek", daysInWeek));
                _DbCommand.Parameters.Add(new SqlParameter("@dayInMonth", dayInMonth));
                _DbCommand.Parameters.Add(new SqlParameter("@activeEndDate", activeEndDate));
                _DbCommand.Parameters.Add(new SqlParameter("@activeEndTime", activeEndTime));

                // Success means only that ExecuteStoredProc returned without throwing;
                // @RETURN_VALUE is not read back here.
                SqlServices.ExecuteStoredProc("[spCreateJobBackup]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("CreateBackupJob failed: " + e.Message);
            }
            finally
            {
                if (_DbCommand != null)
                    _DbCommand.Dispose();
            }

            return bSuccess;
        }

        /// <summary>
        /// This method builds a dynamic statement instead of a parameter collection, so every
        /// string piece goes through the private quoting helpers at the bottom of the class before
        /// it is formatted in.
        /// </summary>
        public bool CreateJobBackupKeepLastWeek(EVVETIATools.SQLServerType SqlServerType, string activeTime, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            // GetSqlDirectory checks the ticket again. If that lookup fails, the path becomes just
            // "\BACKUP".
            string sqlbkpDir = GetSqlDirectory(SqlServerType, ulSessionTicket) + "\\BACKUP";

            int activeTimeValue;
            // activeTime must be a whole-number string such as "2300". Parsing it to an int means
            // only digits and a sign can reach the SQL text. Anything else, including null or
            // "23:00", is logged and yields false.
            if (!int.TryParse(activeTime, out activeTimeValue))
            {
                LogEvent.LogError("CreateJobBackupKeepLastWeek failed: invalid active time.");
                return bSuccess;
            }

            // {0} is a bracketed identifier, while {1} and {2} sit inside single quotes. The
            // helpers must match these positions: QuoteIdentifier for the USE target and
            // EscapeLiteral for the quoted arguments.
            string sqlStat = "USE {0} EXEC spCreateJobBackupKeepLastWeek '{1}', '{2}', {3}";
            // Example: database "Main", user "ab'c", directory "C:\Sql" and time 2300 give USE
            // [Main] EXEC spCreateJobBackupKeepLastWeek 'ab''c', 'C:\Sql\BACKUP', 2300.
            sqlStat = String.Format(sqlStat, QuoteIdentifier(GetDatabaseName(ulSessionTicket)), EscapeLiteral(GetSqlUserName(ulSessionTicket)), EscapeLiteral(sqlbkpDir), activeTimeValue);

            try
            {
                // The text runs as one batch, and true means only that no exception was raised.
                SqlServices.ExecuteSqlStatement(sqlStat);
                bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("CreateJobBackupKeepLastWeek failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// enabled chooses between two different statements: removing the PurgeTransactions job, or
        /// creating it through spCreateJobPurge with the given frequency.
        /// </summary>
        public bool CreateJobPurgeTransactions(bool enabled, int frequency, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            string sqlStat = string.Empty;
            // This name is used only as the prefix of the log line, so the message names the
            // operation that was actually attempted.
            string strExceptionName = string.Empty;

            if (!enabled)
            {
                strExceptionName = "DeleteJobPurgeTransactions";
                // The count check makes the delete a no-op when msdb has no job named
                // PurgeTransactions, so disabling twice still returns true. "use msdb" switches
                // database inside the batch before sp_delete_job runs.
                sqlStat = "IF (SELECT COUNT(*) FROM msdb.dbo.sysjobs WHERE name = N'PurgeTransactions') > 0 " +
                            " begin use msdb exec sp_delete_job @job_name = 'PurgeTransactions' end";
            }
            else
            {
                strExceptionName = "CreateJobPurgeTransactions";
                // frequency is an int, so its text holds only digits and an optional minus sign.
                // Example: database "Main", user "sa" and frequency 6 give USE [Main] EXEC
                // spCreateJobPurge 'sa', 6.
                sqlStat = "USE " + QuoteIdentifier(GetDatabaseName(ulSessionTicket)) + " EXEC spCreateJobPurge '" + EscapeLiteral(GetSqlUserName(ulSessionTicket)) + "', " + frequency.ToString();
            }

            try
            {
                SqlServices.ExecuteSqlStatement(sqlStat);
                bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError(strExceptionName + " failed: " + e.Message);
            }

            return bSuccess;
        }

        /// <summary>
        /// This overload uses the session's current database name. With a rejected ticket that name
        /// is empty, and the overload it calls then returns false on its own ticket check.
        /// </summary>
        public bool UpdateDatabase(string inFile, string outFile, ulong ulSessionTicket, ref string outError)
        {
            return UpdateDatabase(GetDatabaseName(ulSessionTicket), inFile, outFile, ulSessionTicket, ref outError);
        }

        /// <summary>
        /// The method never writes outError itself. It is passed by reference to
        /// SqlServices.UpdateDatabase, so on a rejected ticket the caller's value is left
        /// untouched.
        /// </summary>
        public bool UpdateDatabase(string dbName, string inFile, string outFile, ulong ulSessionTicket, ref string outError)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (SqlServices.UpdateDatabase(dbName, inFile, outFile, ref outError))
                    bSuccess = true;
            }
            catch (Exception e)
            {
                // The log entry includes the database name and the whole exception, unlike most
                // members, which log only e.Message.
                LogEvent.LogError("UpdateDatabase failed for " + dbName, e);
            }

            return bSuccess;
        }

        /// <summary>
        /// table and column are handed to SqlServices unchanged; how they are placed into SQL is
        /// decided there.
        /// </summary>
        public string GetDbVersion(string table, string column, ulong ulSessionTicket)
        {
            string version = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return version;

            try
            {
                version = SqlServices.GetDbVersion(table, column);
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetDbVersion failed: " + e.Message);
            }

            return version;
        }

        /// <summary>
        /// Works like the overload above, with columnSortBy also passed through unchanged.
        /// </summary>
        public string GetDbVersion(string table, string column, string columnSortBy, ulong ulSessionTicket)
        {
            string version = string.Empty; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return version;

            try
            {
                version = SqlServices.GetDbVersion(table, column, columnSortBy);
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetDbVersion failed: " + e.Message);
            }

            return version;
        }

        /// <summary>
        /// Reads a purge count and its unit from a configuration file. The count is returned and
        /// the unit is reported through PurgeUnitType, 0 for MONTH and 1 for DAY. Every failure
        /// path returns 0 without logging.
        /// </summary>
        public int GetPurgeFrequencyByDayOrMonth(string configFile, string keyPurgeFrequencyVal, string keyPurgeFrequencyUnit, ref int PurgeUnitType, ulong ulSessionTicket)
        {
            int retVal = 0;

            try
            {
                // PurgeUnitType is reset before the ticket check, so it is 0 on every early
                // return, including a rejected ticket.
                PurgeUnitType = 0;

                if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                {
                    return 0;
                }
                
                string tmpVal = "";
                tmpVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, keyPurgeFrequencyVal);
                // An empty value means no purge is configured, and 0 is returned before the unit
                // key is read.
                if (tmpVal.Length == 0)
                {
                    return 0;
                }

                // A non-numeric value makes Convert.ToInt32 throw, and the bare catch below turns
                // that into 0.
                retVal = System.Convert.ToInt32(tmpVal);

                tmpVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, keyPurgeFrequencyUnit);
                // ToUpper makes the match case-insensitive, so "month", "Month" and "MONTH" all
                // match; SetPurgeFrequencyByDayOrMonth writes the lowercase forms. Example: value
                // "30" with unit "day" returns 30 and sets PurgeUnitType to 1.
                if (tmpVal.ToUpper().CompareTo("MONTH") == 0)
                {
                    PurgeUnitType = 0;
                }
                else if (tmpVal.ToUpper().CompareTo("DAY") == 0)
                {
                    PurgeUnitType = 1;
                }
                else
                {
                    // An unrecognized unit discards the count already parsed into retVal and
                    // returns 0, with PurgeUnitType still 0.
                    return 0;
                }

            }
            catch
            {
                return 0;
            }

            return retVal;
        }

        /// <summary>
        /// This is the single-key variant without a unit. 0 means not configured, but a value that
        /// does not parse as an int falls back to 6 rather than 0.
        /// </summary>
        public int GetPurgeFrequency(string configFile, string key, ulong ulSessionTicket)
        {
            int PurgeFrequency = 0; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return PurgeFrequency;
            try
            {
                string tmpVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, key);
                if (tmpVal != string.Empty)
                {
                    try
                    {
                        PurgeFrequency = System.Convert.ToInt32(tmpVal);
                    }
                    catch
                    {
                        // Example: "abc" gives 6, "" gives 0 because the parse is skipped, and
                        // "12" gives 12.
                        PurgeFrequency = 6;
                    }
                }
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetPurgeFrequency failed.", e); 
            }

            return PurgeFrequency;
        }

        /// <summary>
        /// Here bSuccess works as a failure flag. Each check sets it to true on a problem, later
        /// steps run only while it is false, and the method returns its negation, so true means the
        /// settings were written or deleted.
        /// </summary>
        public bool SetPurgeFrequencyByDayOrMonth(string configFile, string strValueKey, string strUnitKey, int unitType, int noUnits, ulong ulSessionTicket)
        {
            bool bSuccess = false;
            string tmpVal = string.Empty;

            try
            {
                // A rejected ticket raises the failure flag, so the method returns false without
                // touching the file.
                if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                {
                    bSuccess = true;
                }

                if (!bSuccess)
                {
                    // Empty key names are rejected. A null key throws on Length and ends in the
                    // catch block, which also returns false.
                    if (strValueKey.Length <= 0 || strUnitKey.Length <= 0)
                    {
                        bSuccess = true;
                    }
                }

                if (!bSuccess)
                {
                    // Month counts are accepted from 0 to 12 and day counts from 0 to 365; any
                    // other unitType is rejected. Example: unitType 0 with noUnits 13 returns
                    // false and leaves the file unchanged.
                    switch (unitType)
                    {
                        case 0:  // MONTH
                            tmpVal = "month";
                            if (noUnits < 0 || noUnits > 12)
                            {
                                bSuccess = true;
                            }
                            break;
                        case 1:  // DAY
                            tmpVal = "day";
                            if (noUnits < 0 || noUnits > 365)
                            {
                                bSuccess = true;
                            }
                            break;
                        default:
                            bSuccess = true;
                            break;
                    }
                }

                if (!bSuccess)
                {
                    // Zero clears the setting by deleting both keys instead of storing a count of
                    // 0.
                    if (noUnits == 0)
                    {
                        EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, strValueKey);
                        EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, strUnitKey);
                    }
                    else
                    {
                        // The value and unit are written in two separate calls. If the second call
                        // throws, the first value is already written and the method still returns
                        // false. Example: unitType 1 with noUnits 30 writes "30" and "day".
                        EvvetiaTools.WriteAppSettingsInConfigFile(configFile, strValueKey, noUnits.ToString());
                        EvvetiaTools.WriteAppSettingsInConfigFile(configFile, strUnitKey, tmpVal);
                    }
                }
            }
            catch (Exception e)
            {
                LogEvent.LogError("SetPurgeFrequency failed.", e);
                // Raising the failure flag here makes the final negation return false.
                bSuccess = true;
            }

            return !bSuccess;
        }

        /// <summary>
        /// noMonths is not range-checked. Zero deletes the key, and any other value, negative ones
        /// included, is written as text.
        /// </summary>
        public bool SetPurgeFrequency(string configFile, string key, int noMonths, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                if (noMonths == 0)
                {
                    EvvetiaTools.DeleteAppSettingsInConfigFile(configFile, key);
                }
                else
                {
                    EvvetiaTools.WriteAppSettingsInConfigFile(configFile, key, noMonths.ToString());
                }
                bSuccess = true;


            }
            catch (Exception e)
            {
                LogEvent.LogError("SetPurgeFrequency failed.", e); 
            }

            return bSuccess;
        }

        public bool ExecutePurge(int noMonths, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte) (0), (System.Byte) (0), "", DataRowVersion.Current, null));
                _DbCommand.Parameters.Add(new SqlParameter("@frequency", noMonths));

                SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                // This log text names ExecutePurgeTransactions, and so do the other two purge
                // methods.
                LogEvent.LogError("ExecutePurgeTransactions failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }

        public bool ExecutePurge(int noMonths, ulong ulSessionTicket, int iCmdTimeOut)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                // The timeout is set on the temporary command before its parameters are collected;
                // otherwise this overload matches the one above.
                _DbCommand.CommandTimeout = iCmdTimeOut;
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte)(0), (System.Byte)(0), "", DataRowVersion.Current, null));
                _DbCommand.Parameters.Add(new SqlParameter("@frequency", noMonths));

                SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                LogEvent.LogError("ExecutePurgeTransactions failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }

        /// <summary>
        /// noUnits and UnitType are passed without checks; the configuration helpers above encode
        /// month as 0 and day as 1.
        /// </summary>
        public bool ExecutePurgeByDayOrMonth(int noUnits, int UnitType, ulong ulSessionTicket, int iCmdTimeOut)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                _DbCommand.CommandTimeout = iCmdTimeOut;
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte) (0), (System.Byte) (0), "", DataRowVersion.Current, null));
                _DbCommand.Parameters.Add(new SqlParameter("@frequency", noUnits));
                _DbCommand.Parameters.Add(new SqlParameter("@unitType", UnitType));

                SqlServices.ExecuteStoredProc("[spExecutePurge]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                LogEvent.LogError("ExecutePurgeTransactions failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }
        
        /// <summary>
        /// Reads a time of day from the configuration file. DateTime.Now is returned for a rejected
        /// ticket, an empty value or an unparsable value, so the caller always gets a DateTime even
        /// when nothing is stored.
        /// </summary>
        public DateTime GetActiveTimeBackupKeepLastWeek(string configFile, string key, ulong ulSessionTicket)
        {
            DateTime Time = DateTime.Now; 

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return Time;

            try
            {
                
                string tmpVal = EvvetiaTools.GetKeyValueFromConfigFile(configFile, key);
                if (tmpVal != string.Empty)
                {
                    try
                    {
                        // A short time string such as "23:00" has no date part, so
                        // Convert.ToDateTime fills in today's date. Parsing uses the current
                        // culture.
                        Time = System.Convert.ToDateTime(tmpVal);
                    }
                    catch
                    {
                        Time = DateTime.Now;
                    }
                }
            }
            catch (Exception e)
            {
                LogEvent.LogError("GetActiveTimeBackupKeepLastWeek failed.", e); 
            }

            return Time;
        }

        public bool SetActiveTimeBackupKeepLastWeek(string configFile, string key, DateTime activeTime, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            try
            {
                // Only the hour and minute part is kept, formatted by ToShortTimeString in the
                // current culture; the date and seconds of activeTime are dropped.
                EvvetiaTools.WriteAppSettingsInConfigFile(configFile, key, activeTime.ToShortTimeString());
                bSuccess = true;
            }
            catch (Exception e)
            {
                LogEvent.LogError("SetActiveTimeBackupKeepLastWeek failed.", e); 
            }

            return bSuccess;
        }

        public bool ExecuteBackupKeepLastWeek(string bkpLocation, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte) (0), (System.Byte) (0), "", DataRowVersion.Current, null));
                _DbCommand.Parameters.Add(new SqlParameter("@file", bkpLocation));

                SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }

        public bool ExecuteBackupKeepLastWeek(string dbName, string bkpLocation, ulong ulSessionTicket)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte)(0), (System.Byte)(0), "", DataRowVersion.Current, null));
                // The explicit database name is sent as @dbname; the other two overloads send no
                // database parameter.
                _DbCommand.Parameters.Add(new SqlParameter("@dbname", dbName));
                _DbCommand.Parameters.Add(new SqlParameter("@file", bkpLocation));

                SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }

        public bool ExecuteBackupKeepLastWeek(string bkpLocation, ulong ulSessionTicket, int iCmdTimeOut)
        {
            bool bSuccess = false;

            if (!MonitoringManager.ValidateSessionTicket(ulSessionTicket))
                return bSuccess;

            SqlCommand _DbCommand = new SqlCommand();

            try
            {
                // The timeout goes on the temporary command before its parameters are handed on
                // through LoadSqlParameters.
                _DbCommand.CommandTimeout = iCmdTimeOut;
                _DbCommand.Parameters.Add(new SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, false, (System.Byte)(0), (System.Byte)(0), "", DataRowVersion.Current, null));
                _DbCommand.Parameters.Add(new SqlParameter("@file", bkpLocation));

                SqlServices.ExecuteStoredProc("[spExecuteBackupKeepLastWeek]", EvvetiaTools.LoadSqlParameters(_DbCommand));
                bSuccess = true;

            }
            catch (Exception e)
            {
                LogEvent.LogError("ExecuteBackupKeepLastWeek failed: ", e);
            }
            finally
            {
                _DbCommand.Dispose();
            }

            return bSuccess;
        }                

        #endregion

        #region Methods.Private
        /// <summary>
        /// Wraps a name in square brackets and doubles any closing bracket, so "a]b" becomes
        /// "[a]]b]" and null becomes "[]".
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "[" + (name ?? string.Empty).Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Doubles single quotes for use inside a quoted SQL string literal, so "it's" becomes
        /// "it''s" and null becomes an empty string. The caller supplies the surrounding quotes.
        /// </summary>
        private static string EscapeLiteral(string value)
        {
            return (value ?? string.Empty).Replace("'", "''");
        }
        #endregion
    }
}
