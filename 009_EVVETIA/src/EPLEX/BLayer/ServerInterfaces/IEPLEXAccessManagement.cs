using System.Data;
using System.Collections;

using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.EPLEX.BLayer.MagCardTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
	/// <summary>
	/// Most query methods return true when the lookup itself ran and report the answer through the
	/// ref flag, so a false return means the check could not be made, not that nothing was
	/// assigned.
	/// </summary>
	public interface IEPLEXAccessManagement
	{

		//It should return a table of MUOperator User objects this includes users with no roles and users with roles other than standard
		DataTable		GetMUOperatorList(CSessionAuthenticationInfo SessionAuthenticationInfo);

		//Check the user belonging to this DAS is assigned to this door or not returns true if able to get there or false if not
		bool IsDASAssignedToThisDoor
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
			ref bool bAssigned);

		//Check if schedule are assigned for the DAS3.2 users or not returns true if able to get there or false if not
		bool IsScheduleAssignedToDAS
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint ScheduleID,
			ref bool bAssigned,
			bool bVerifyForDelete);

		//Check if HV are assigned to any Door returns true if able to get there or false if not
		bool IsHolidayVacationAssignedToDoor
			(CSessionAuthenticationInfo SAI,
			uint HolidayID,
			ref bool bAssigned );

		//Get the Credential type of the managers managing the specified Door Group will be used to figure out if the user fits cretirea to acess this door group when adding users to a door group
		//Delete will be ignored for EPlex admin it will be used for door group manager
		bool GetThisDoorGroupManagerCredentialType
			(CSessionAuthenticationInfo sessionInfo,
			uint DoorGroupID,
			ref int CredentialTypeID);

		// Get Access Schedule Information for a specific Access Group
		DataTable GetThisDoorAccessSchedules
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
			EPlexAccessProfileTypes AccessProfileType);

		// Get assigned user list and relevant info for the Specific Door
		DataTable GetAssignedUserListForThisDoor
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID);

		// Get assigned user list and relevant info for the Specific Door with normal sched info Noted SecurityAccess
		DataTable GetAssignedUserListForADoor
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID);

		// Get counts of users for each door ( Access Group and Specific users )
		DataTable GetDoorUserCount
			(CSessionAuthenticationInfo SessionAuthenticationInfo);

		// Get unassigned user list and relevant info for the Specific Door with normal sched info Noted SecurityAccess
		DataTable GetUnAssignedUserListForADoor
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID);

		// Get Access Schedules for a specific user from an Access Group
		DataTable GetAccessSchedulesForAUserFromAG
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
			uint UserID);

		// Get User Access Level for a specific user from an Door
		DataTable GetUserAccessUserPrivileges
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
			uint UserID);

		// Get Access Schedules for a specific user from an Specific User Map
		DataTable GetAccessSchedulesForAUserFromSpecific
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
			uint UserID);

		// Get user Counts for a specific Door
		int GetAssignedUserCountForThisDoor
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
            uint DoorID,
			uint DoorGroupID);

		// Get user Counts for a specific Door
		int GetAssignedUserCountForThisDoorAG
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID);

		// Get Unassigned user list for a specific Door
		DataTable GetUnassignedUserListForThisDoor
			( CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint DoorID,
		    uint UserGroupFilterID,
            int UserTypesFilterID,
            uint DGManagerID);

		// Get user information for a specific spificic user id - this will not have securityaccess
		DataTable GetThisUserDoorAccess
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint UserID,
			uint DoorID);

		// Get user information for a specificy specific user id
		int CountThisUserDoorAccess
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint UserID,
			uint DoorID);

		// Save one door specific access
		bool SaveDoorUserSpecificAccess
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			ArrayList AddedNoSchedules,
			ArrayList RemovedNoSchedules,
			ArrayList AddedSpecificSchedules,
			ArrayList RemovedSpecificSchedules,
			ArrayList AddedAccessUsers,
			ArrayList RemovedAccessUsers,
			ArrayList RemovedAllSpecific,
			uint DoorID);

		// SaveDoorUserSpecificAccess used for 4.1
		bool SaveDoorUserSpecificAccess
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			Hashtable userAccess);
	
		//Take the SAI and return the User Details
		DataTable GetAllAccessInformationForUser
			(CSessionAuthenticationInfo sessionInfo,
			uint uiUserID);

		/// <summary>
		/// Takes the mag-card user id, not the main user id, so passing a plain user id looks up
		/// the wrong person.
		/// </summary>
		DataTable GetAllDoorsAccessedByUser
			(CSessionAuthenticationInfo sessionInfo,
			uint uiMagUserID);

		/// <summary>
		/// Same lookup as the one above, narrowed to doors that support temporary cards; the
		/// argument is also a mag-card user id.
		/// </summary>
		DataTable GetAllDoorsAccessedByUserWhereTempCardSupported
			(CSessionAuthenticationInfo sessionInfo,
			uint uiMagUserID);

		/// <summary>
		/// The id is an access-user record id, not a user id, so one call deletes one
		/// specific-access entry.
		/// </summary>
		bool DeleteThisSpecificAccess
			(CSessionAuthenticationInfo sessionInfo,
			uint accessUserID);

		// Return the bool flag if the user is assigned to the door acessschedule, false if not assigned or bad params 
		bool IsUserAssignedToThisDoorAccessSchedule
			(CSessionAuthenticationInfo sessionInfo, 
			uint DoorID,
			uint DASID,
			ref bool bAssigned);

		// Return the bool flag if the user is assigned to any door already with this DAS id assigned
		bool IsUserAssignedToTheseDoorAccessSchedule
			(CSessionAuthenticationInfo sessionInfo,
			uint []DASIDlist,
			ref bool bAssigned);

		// Return the bool flag if the user ia assigned to the door group or false
		bool IsUserHasAccessToThisDoorGroupDoors
			(CSessionAuthenticationInfo sessionInfo,
			uint DoorGroupID,
			uint UserID,
			ref bool bAssigned);

		// Return the bool flag if the user has any doors or none
		bool IsUserHasAccessToAnyDoor
			(CSessionAuthenticationInfo sessionInfo,
			uint UserID,
			ref bool bAssigned);

		// Remove the Mobile MU credetial type user from a DG after promotion
		bool RemoveThisStandardManagerAfterPromotion
			(CSessionAuthenticationInfo sessionInfo,
			uint DoorGroupID,
			uint UserID);
        
		// Remove the Mobile MU credetial type user from a Door after promotion
		bool RemoveThisStandardManagerFromAllDoorsAfterPromotion
			(CSessionAuthenticationInfo sessionInfo,
			uint DoorID);

		/// <summary>
		/// Only the user id is passed, so the answer covers every door rather than a single one.
		/// </summary>
		bool UserHasAccessToDoor
			( CSessionAuthenticationInfo sessionInfo,
			 uint UserID);

		/// <summary>
		/// Takes a long user id where the rest of the interface uses uint, so callers holding a
		/// uint widen it without loss.
		/// </summary>
		bool UserHasSomeDoorAccess
			( CSessionAuthenticationInfo sessionInfo,
			long UserID);

		//Take the SAI and return the some partial data of User Details
		DataTable GetThisUserAccessInformationForCheckInCheckOut
			(CSessionAuthenticationInfo sessionInfo,
			uint uiUserID);
	}   //end of public interface IEPLEXAccessManagement
}
