/*
 * Declares the server-side contract for lock administration. It covers access groups, door groups,
 * doors, firmware, notes, CAC issuers, schedules, time zones and holidays or vacations. Every
 * member except GetResponseDateFromTransactionRequest takes a CSessionAuthenticationInfo first, so
 * a caller needs that session object before nearly any call. Reads either return a DataTable
 * directly or return a bool and hand their value back through a ref or out parameter. Adds,
 * updates and deletes take a whole data object or an ID with a new value, and return bool.
 */
using System.Data;
using System.Collections.Generic;
using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    /// <summary>
    /// Members are grouped by #region; a few, such as GetDoorGroupIDByDoorID, firmware and alarm
    /// calls, and GetTimeZoneNameAndUsageList, sit outside any region.
    /// </summary>
    public interface IEPLEXLockManagement
    {
        //Generic functions
        bool IsNameExist(CSessionAuthenticationInfo sessionInfo, EPlexNamesToSearch eName, string sInName, ref bool bExist, uint uiID);
        /// <summary>
        /// Same shape as the overload above but carries a second name, sInName1; C# picks between
        /// them by the number of string arguments.
        /// </summary>
        bool IsNameExist(CSessionAuthenticationInfo sessionInfo, EPlexNamesToSearch eName, string sInName, string sInName1, ref bool bExist, uint uiID);
        /// <summary>
        /// Takes no session info and returns a DateTime with no success flag, so this signature
        /// gives no separate way to report a missing request.
        /// </summary>
        System.DateTime GetResponseDateFromTransactionRequest(long TransactionRequestID);

        #region Access Group
        /// <summary>
        /// IncludeNone asks for the list to carry an extra none choice alongside the real access
        /// groups.
        /// </summary>
        DataTable GetAccessGroupList(CSessionAuthenticationInfo sessionInfo, bool IncludeNone);
        DataTable GetAccessGroupListWithUsersAndDoorsCount(CSessionAuthenticationInfo sessionInfo);
        /// <summary>
        /// Because sAccessGroupName is ref, C# requires the caller to assign it before the call,
        /// even though the name is meant to come back through it.
        /// </summary>
        bool GetAccessGroupNameByID(CSessionAuthenticationInfo sessionInfo, uint uiAccessGroupID, ref string sAccessGroupName);
        bool AddAccessGroup(CSessionAuthenticationInfo SessionAuthenticationInfo, CAccessGroupData AGData);
        bool UpdateAccessGroupName(CSessionAuthenticationInfo SessionAuthenticationInfo, CAccessGroupData AGData);
        bool DeleteAccessGroup(CSessionAuthenticationInfo SessionAuthenticationInfo, CAccessGroupData AGData);

        DataTable GetDoorListShort(CSessionAuthenticationInfo sessionInfo);
        DataTable GetAccessGroupAccessSchedulesList(CSessionAuthenticationInfo sessionInfo, uint uiAccessGroupID);
        /// <summary>
        /// Needs both a door ID and an access group ID, unlike the other schedule lookups, which
        /// take one ID.
        /// </summary>
        DataTable GetAccessScheduleListForADoor(CSessionAuthenticationInfo sessionInfo, uint uiDoorID, uint uiAccessGroupID);
        DataTable GetUserListBasicForAccessGroup(CSessionAuthenticationInfo sessionInfo, uint uiAccessGroupID);
        DataTable GetUserListAvailableForAccessGroup(CSessionAuthenticationInfo sessionInfo);
        /// <summary>
        /// Returns the count as a uint directly, so zero users and a failed lookup have the same
        /// return type.
        /// </summary>
        uint GetTotalUsersPerDoor(CSessionAuthenticationInfo sessionInfo, uint AccessGroupID, uint DoorID);
        uint GetTotalUsersOverWritingAccessGroup(CSessionAuthenticationInfo sessionInfo, uint AccessGroupID);
        #endregion

        #region Door Group
        DataTable GetDoorGroupList(CSessionAuthenticationInfo sessionInfo);
        DataTable GetDoorGroupListWithManagerUsers(CSessionAuthenticationInfo sessionInfo);
        DataTable GetThisDoorGroupInfo(CSessionAuthenticationInfo sessionInfo, uint uiDoorGroupID);
        bool GetDoorGroupNameByID(CSessionAuthenticationInfo sessionInfo, uint uiDoorGroupID, ref string sDoorGroupName);
        bool GetDoorGroupNameByDoorName(CSessionAuthenticationInfo sessionInfo, string sDoorName, ref string sDoorGroupName);
        DataTable GetThisDoorGroupHolidaysVacations(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorGroupID);
        DataTable GetThisDoorGroupManager(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorGroupID);
        /// <summary>
        /// Goes from a user to the door groups that user manages, the reverse of
        /// GetThisDoorGroupManager.
        /// </summary>
        DataTable GetAllDoorGroupIDsForManager(CSessionAuthenticationInfo SessionAuthenticationInfo, uint UserID);
        /// <summary>
        /// The count comes back as int through outDoorCount, while door group IDs here are uint.
        /// </summary>
        bool GetDoorGroupDoorCount(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DGID, ref int outDoorCount);
        bool IsThisHolidayVacationAssigned(CSessionAuthenticationInfo SessionAuthenticationInfo, uint HolVacID, ref bool bAssigned);
        /// <summary>
        /// Gives two separate answers through ref, one for time zones and one for schedules, unlike
        /// IsThisHolidayVacationAssigned, which gives one.
        /// </summary>
        bool IsThisHolidayVacationAssignedToTimeZone(CSessionAuthenticationInfo SessionAuthenticationInfo, uint HolVacID, ref bool bAssignedToTz, ref bool bAssignedToSch);
        bool IsAtLeasOneDoorGroupHasAssignedDoors(CSessionAuthenticationInfo SessionInfo, ref bool hasAssigned);
        bool AddDoorGroup(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorGroupData DGData);
        bool UpdateDoorGroup(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorGroupData DGData);
        bool UpdateDoorGroupName(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorGroupID, string DoorGroupName);
        /// <summary>
        /// logAudit lets the caller choose whether this change is audited; the all-groups variant
        /// below takes no such flag.
        /// </summary>
        bool UpdateDoorGroupDoorMembersCredential(CSessionAuthenticationInfo sessionInfo, uint DoorGroupID, uint CredentialTypeID, bool logAudit);
        bool UpdateAllDoorGroupsDoorMembersCredential(CSessionAuthenticationInfo sessionInfo, uint CredentialTypeID);
        bool DeleteDoorGroup(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorGroupData DGData);
        /// <summary>
        /// Applies one manager user and credential type across all door groups in a single call.
        /// </summary>
        bool SetManagerUserToAllDoorGroups(CSessionAuthenticationInfo SessionInfo, uint MasterUserID, uint CredentialTypeID);
        #endregion
        bool GetDoorGroupIDByDoorID(CSessionAuthenticationInfo sessionInfo, uint uiDoorID, ref uint uiDoorGroupID);

        #region Door
        DataTable GetDoorList(CSessionAuthenticationInfo sessionInfo);
        DataTable GetOnlineDoorList(CSessionAuthenticationInfo sessionInfo);
        /// <summary>
        /// bRefreshNow is passed so the caller can ask for a fresh check rather than whatever state
        /// is already held.
        /// </summary>
        bool IsAllDoorsSynched(CSessionAuthenticationInfo sessionInfo, bool bRefreshNow);
        DataTable GetDoorListFromView(CSessionAuthenticationInfo sessionInfo);
        DataTable GetThisDoorFromView(CSessionAuthenticationInfo sessionInfo, uint uiDoorID);
        /// <summary>
        /// DoorsWithZACNoOnly narrows the door list; the rows come back through outTable while the
        /// bool is returned separately.
        /// </summary>
        bool GetE7100DoorGroupDoorList(CSessionAuthenticationInfo sessionInfo, uint uiDGroupID, ref DataTable outTable, bool DoorsWithZACNoOnly);
        bool GetDoorGroupDoorList(CSessionAuthenticationInfo sessionInfo, uint uiDGroupID, ref DataTable outTable);
        /// <summary>
        /// Overloaded with the next line: a uint argument selects lookup by door ID and a string
        /// selects lookup by door name, both filling outTable.
        /// </summary>
        bool GetDoorInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiDoorID, ref DataTable outTable);
        bool GetDoorInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, string sDoorName, ref DataTable outTable);
        bool GetDoorTypeIDByDoorID(CSessionAuthenticationInfo sessionInfo, uint uiDoorID, ref uint uiDoorTypeID);
        uint GetThisDoorServiceUserDAS(CSessionAuthenticationInfo sessionInfo, uint DoorID);
        bool AddDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorProfile DoorData);
        bool UpdateDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorProfile DoorData);
        bool UpdateDoorName(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID, string DoorName);
        bool DeleteDoor(CSessionAuthenticationInfo SessionAuthenticationInfo, CDoorProfile DoorData);
        /// <summary>
        /// flagChange and IDToSearhFrom are used together; the enum value says which kind of record
        /// the ID belongs to.
        /// </summary>
        bool SetDoorProgramming(CSessionAuthenticationInfo SessionAuthenticationInfo, EPLEXDoorDirtyFlagChange flagChange, uint IDToSearhFrom);
        /// <summary>
        /// Targets a single door by ID and sets its dirty flag to the given value explicitly.
        /// </summary>
        bool SetDoorProgrammingSpecific(CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiDoorID, bool bDirtyFlag);
        bool GetLockTypeNameByID(CSessionAuthenticationInfo sessionInfo, uint uiLockTypeID, ref string sLockTypeName);
        /// <summary>
        /// DoorIDList is an untyped ArrayList, so the compiler does not check the element type of
        /// the IDs passed.
        /// </summary>
        bool BulkDeleteDoors(CSessionAuthenticationInfo sessionInfo, System.Collections.ArrayList DoorIDList, bool UsingAccessGroup);
        /// <summary>
        /// DoorTransactionTable is an out parameter, so C# requires every implementation to assign
        /// it before returning; door IDs here are int, not uint.
        /// </summary>
        bool GetDoorTransactions(CSessionAuthenticationInfo sessionInfo, System.DateTime SinceDT, System.Collections.Generic.List<int> DoorIDList, out DataTable DoorTransactionTable);
        #endregion
        bool InsertFirmwareFile(CSessionAuthenticationInfo SessionAuthenticationInfo, CFirmwareData firmware);
        /// <summary>
        /// Reports how many firmware files were removed through FilesDeleted.
        /// </summary>
        bool DeleteFirmwareFiles(CSessionAuthenticationInfo SessionAuthenticationInfo, ref int FilesDeleted);
        DataTable GetFirmwareVersions(CSessionAuthenticationInfo SessionAuthenticationInfo);
        /// <summary>
        /// Takes int door and hub IDs, unlike the uint door IDs used elsewhere in this interface.
        /// </summary>
        bool UpdateFirmwareUpgradeDate(CSessionAuthenticationInfo SessionAuthenticationInfo, int doorID, int hubID);
        /// <summary>
        /// Update and clear commands below both address hubs by a list of int IDs, not doors.
        /// </summary>
        bool SendFirmwareUpdateCommand(CSessionAuthenticationInfo SessionAuthenticationInfo, List<int> HubIDList);
        bool SendClearFirmwareCommand(CSessionAuthenticationInfo SessionAuthenticationInfo, List<int> HubIDList);
        /// <summary>
        /// Identifies the alarm by device and transaction ID and stores a free-text note with the
        /// acknowledgement.
        /// </summary>
        bool AcknowledgeDoorAlarm(CSessionAuthenticationInfo SessionAuthenticationInfo, uint deviceID, uint transactionID, string note);

        #region Notes
        bool AddNote(CSessionAuthenticationInfo sessionInfo, CNoteData noteData);
        DataTable GetNote(CSessionAuthenticationInfo SessionAuthenticationInfo, int noteID);
        #endregion

        #region CCID Issuer
        /// <summary>
        /// When a matching issuer is found, its ID is handed back through uiExistingCACIssuerID.
        /// </summary>
        bool DoesCACIssuerExist(CSessionAuthenticationInfo SessionAuthenticationInfo, CCACIssuerData CACIssuerData, ref uint uiExistingCACIssuerID);
        /// <summary>
        /// The ID of the new issuer comes back as int through iCACIssuerIDVal, while the lookups
        /// take uint.
        /// </summary>
        bool AddCACIssuer(CSessionAuthenticationInfo SessionAuthenticationInfo, CCACIssuerData CACIssuerData, ref int iCACIssuerIDVal);
        bool GetCACIssuerInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiCACIssuerID, ref DataTable dtIssuer);
        bool GetAllCACIssuerInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, ref DataTable dtAllIssuerInfo);
        bool DeleteCACIssuer(CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiIssuerID);
        #endregion

        #region Schedule
        /// <summary>
        /// withAlways and selLockType both shape which schedules are listed.
        /// </summary>
        DataTable GetSchedulesList(CSessionAuthenticationInfo sessionInfo, bool withAlways, LockType selLockType);
        DataTable GetThisSchedule(CSessionAuthenticationInfo sessionInfo, uint iScheduleID);
        /// <summary>
        /// Returns the name as a string directly, with no bool or ref result.
        /// </summary>
        string GetThisScheduleName(CSessionAuthenticationInfo sessionInfo, uint iScheduleID);
        bool AddSchedule(CSessionAuthenticationInfo SessionAuthenticationInfo, CSchedule Schedule);
        bool UpdateSchedule(CSessionAuthenticationInfo SessionAuthenticationInfo, CSchedule Schedule);
        bool UpdateScheduleName(CSessionAuthenticationInfo SessionAuthenticationInfo, uint ScheduleID, string ScheduleName);
        bool DeleteSchedule(CSessionAuthenticationInfo SessionAuthenticationInfo, CSchedule Schedule);
        #endregion

        #region TimeZone
        /// <summary>
        /// withDefault here and in GetTimeZonesNameList controls whether a default entry appears in
        /// the list.
        /// </summary>
        DataTable GetTimeZonesList(CSessionAuthenticationInfo sessionInfo, bool withDefault);
        DataTable GetThisTimeZone(CSessionAuthenticationInfo sessionInfo, uint iTimeZoneID);
        DataTable GetTimeZonesNameList(CSessionAuthenticationInfo sessionInfo, bool withDefault);
        bool AddTimeZone(CSessionAuthenticationInfo SessionAuthenticationInfo, CTimeZone TimeZone);
        /// <summary>
        /// Time zone lines are added and updated through their own calls, separate from the time
        /// zone itself.
        /// </summary>
        bool AddTimeZoneLine(CSessionAuthenticationInfo SessionAuthenticationInfo, CTimeZoneLine TimeZoneLine);
        bool UpdateTimeZone(CSessionAuthenticationInfo SessionAuthenticationInfo, CTimeZone TimeZone);
        bool UpdateTimeZoneLine(CSessionAuthenticationInfo SessionAuthenticationInfo, CTimeZoneLine TimeZoneLine);
        bool DeleteTimeZone(CSessionAuthenticationInfo SessionAuthenticationInfo, CTimeZone TimeZone);
        #endregion

        /// <summary>
        /// Lists each time zone name with its usage; it sits outside the TimeZone region.
        /// </summary>
        DataTable GetTimeZoneNameAndUsageList(CSessionAuthenticationInfo sessionInfo);

        #region Holiday Vacation
        DataTable GetSolitaireVacations(CSessionAuthenticationInfo sessionInfo);
        DataTable GetHolidayVacationsList(CSessionAuthenticationInfo sessionInfo);
        DataTable GetThisHolidayVacation(CSessionAuthenticationInfo sessionInfo, uint iHolidayVacationID);
        DataTable GetThisDoorHolidaysVacations(CSessionAuthenticationInfo SessionAuthenticationInfo, uint DoorID);
        bool AddHolidayVacation(CSessionAuthenticationInfo SessionAuthenticationInfo, CHolidayVacation HolidayVacation);
        bool UpdateHolidayVacation(CSessionAuthenticationInfo SessionAuthenticationInfo, CHolidayVacation HolidayVacation);
        bool UpdateHolidayVacationName(CSessionAuthenticationInfo SessionAuthenticationInfo, uint HolVacID, string HolVacName);
        bool DeleteHolidayVacation(CSessionAuthenticationInfo SessionAuthenticationInfo, CHolidayVacation HolidayVacation);
        /// <summary>
        /// Takes a whole CHolidayVacation, like DeleteHolidayVacation, to clear its time zone link.
        /// </summary>
        bool ClearTimeZoneVacation(CSessionAuthenticationInfo SessionAuthenticationInfo, CHolidayVacation HolidayVacation);
        #endregion
    }
}
