/*
 * Declares the M-unit contract. It stores door diagnostics, lock audits and activities, then reads
 * doors, users, schedules and holidays back. The write calls and IsNameExist take no session info,
 * while every read call takes a CSessionAuthenticationInfo.
 */
using System;
using System.Data;
using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    public interface IEPLEXMUnitManagement
    {
        /// <summary>
        /// Unlike the lock-management version, this overload has no session info and no ID
        /// argument.
        /// </summary>
        bool IsNameExist(EPlexNamesToSearch eName, string sInName, ref bool bExist);


        /// <summary>
        /// Each of the three add calls takes one info object and returns bool.
        /// </summary>
        bool AddDoorsDiagnostic(CLocksDiagnosticsInfo DoorsDiagInfo);
        bool AddDoorAudits(CLockAuditInfo DoorAuditInfo);
        bool AddMUActivities(CMUActivitiesInfo ActivitiesInfo);

        DataTable GetMUDoorList(CSessionAuthenticationInfo SessionAuthenticationInfo);
        DataTable GetMUDoorLockAuditInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
        DataTable GetLockAuditTableSchema(CSessionAuthenticationInfo SessionAuthenticationInfo);
        DataTable GetMUDoorInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiDoorID);
    	
        DataTable GetMUAssignedUserListForThisDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
        /// <summary>
        /// Besides the returned table, it fills a config timestamp, users to delete, users to add
        /// and a programming type through ref parameters.
        /// </summary>
        DataTable GetMUAssignedUserListForThisDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID, ref DateTime CfgTimestamp, 
                                                   ref DataTable dtUsersToDelete, ref DataTable dtUsersToAdd, ref EplexUsersProgrammingType ProgrammingType);

        /// <summary>
        /// Adds ExpectedLockCfgTime as a further ref output on top of the previous overload.
        /// </summary>
        DataTable GetMUAssignedUserListForThisDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID, ref DateTime CfgTimestamp,
                                                   ref DataTable dtUsersToDelete, ref DataTable dtUsersToAdd, ref EplexUsersProgrammingType ProgrammingType, ref DateTime ExpectedLockCfgTime);

        DataTable GetMUDoorsDiagnosticInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
        DataTable GetMUActivitiesInfo(CSessionAuthenticationInfo SessionAuthenticationInfo);
        DataTable GetLockAuditTypesInfo(CSessionAuthenticationInfo SessionAuthenticationInfo);

        DataTable GetMUActiveCards(CSessionAuthenticationInfo SessionAuthenticationInfo);
        DataTable GetMUUsers(CSessionAuthenticationInfo SessionAuthenticationInfo);
        
        DataTable GetThisMUDoorScheduleList(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
        DataTable GetMUAllSolitaireSchedules(CSessionAuthenticationInfo SessionAuthenticationInfo);
        DataTable GetMUAllUsers(CSessionAuthenticationInfo SessionAuthenticationInfo);

        DataTable GetThisMUDoorHolidaysVacations(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
    }
}
