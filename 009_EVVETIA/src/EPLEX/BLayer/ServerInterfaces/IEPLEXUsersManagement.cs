/*
 * Declares the server-side contract for managing user groups and users: listing, lookup by ID,
 * add, update, delete, batch and bulk enrollment, PIN checks and status flags. Every member except
 * GetUsersCount and IsMasterUserAssignedToDoorGroup takes a CSessionAuthenticationInfo as its
 * first argument. Members return either a DataTable or a bool, and the bool-returning lookups hand
 * their value back through a ref parameter that the caller supplies. Group members take a whole
 * CUserGroupData, while user members mix CUserData objects with numeric user IDs.
 */
using System.Collections;
using System.Collections.Specialized;
using System.Data;

using EVVETIA.EPLEX.BLayer.EPLEXTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
	#region Users management interface.

	public interface IEPLEXUsersManagement
	{
		#region User's Group Management

		//!Retrieve a list of the manager users [GetBasicManagerUserList]
		DataTable   GetBasicManagerUserList (
			CSessionAuthenticationInfo SessionInfo);

		//!Retrieve a list of the manager users +more info [GetManagerUserListWithInfo]
		DataTable   GetManagerUserListWithInfo (
			CSessionAuthenticationInfo SessionInfo);

		//!Get the list of all service and M-Unit types
		DataTable   GetService_MUnitTypes(
			CSessionAuthenticationInfo SessionInfo);

		//!Retrieve User groups list.
		DataTable   GetUserGroupList (
			CSessionAuthenticationInfo SessionInfo);

		//!Retrieve's an User Group name.
		bool        GetUserGroupNameByID (
			CSessionAuthenticationInfo SessionInfo, 
			uint uiUserGroupID, 
			ref string sUserGroupName);

        /// <summary>
        /// The answer comes back in bAnswer, separate from the bool return value, so callers must
        /// read both.
        /// </summary>
        bool IsUsersAssignedToThisUserGroup(
            CSessionAuthenticationInfo SessionInfo,
            uint UserGroupID,
            ref bool bAnswer);

		//!Add an User Group.
		bool        AddUserGroup (
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			CUserGroupData UGData);

		//!Modify an User Group.
		bool        UpdateUserGroup (
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			CUserGroupData UGData);

		//!Delete an User Group.
		bool        DeleteUserGroup (
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			CUserGroupData UGData);

		#endregion

        /// <summary>
        /// Takes no session argument, unlike the list methods below.
        /// </summary>
        int GetUsersCount();

		DataTable	GetUserList(
			CSessionAuthenticationInfo sessionInfo);

        DataTable GetUserListBasic(
			CSessionAuthenticationInfo sessionInfo);

        DataTable GetUserListBasicFromView(
            CSessionAuthenticationInfo sessionInfo);

        /// <summary>
        /// Besides the table, the card format is returned through the ref flag bWiegand26BitFormat.
        /// </summary>
        DataTable GetUserListBasicAndCardInfoFromView(
                CSessionAuthenticationInfo sessionInfo,
                ref bool bWiegand26BitFormat);


        DataTable GetUserListForEncoding(
            CSessionAuthenticationInfo sessionInfo);

		bool		GetUserInfo(
			CSessionAuthenticationInfo sessionInfo, 
			uint uiUserID,
			ref DataTable outTable);

        /// <summary>
        /// The user ID here is an int, while most other user lookups take a uint.
        /// </summary>
        bool GetMagUserInfo(
            CSessionAuthenticationInfo sessionInfo,
            int SolUserID,
            ref DataTable outTable);

        bool GetUserDetailedInfo(
            CSessionAuthenticationInfo sessionInfo,
            ref DataTable outTable);


		bool		GetUserGroupIDByUserID(
			CSessionAuthenticationInfo sessionInfo, 
			uint uiUserID, 
			ref uint uiUserGroupID);

        bool GetLastUserCardCount(
            CSessionAuthenticationInfo SessionAuthenticationInfo, uint uiUserID, ref int iLastUserCardCount);

		bool		GetUserTypeIDByUserID(
			CSessionAuthenticationInfo sessionInfo, 
			uint uiUserID, 
			ref uint uiUserTypeID);

        bool IsThisUserHasActiveKeycard(
            CSessionAuthenticationInfo autInfo,
            uint UserID, 
            ref bool bActiveKeycard);

		/// <summary>
		/// The new user's ID comes back through iUserIDVal.
		/// </summary>
		bool		AddUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			CUserData UserData,
            ref int iUserIDVal);

        /// <summary>
        /// Groups are named by string rather than by ID, and IsUpdate selects between adding and
        /// updating the user and card data.
        /// </summary>
        bool AddUserBatch(
            CSessionAuthenticationInfo SessionAuthenticationInfo,
            CUserData UserData,
            CCardData CardData,
            bool IsUpdate,
            string UserGroupName,
            string AccessGroupName);

        bool DeleteUserBatch(
            CSessionAuthenticationInfo SessionAuthenticationInfo,
            int UserID);

        /// <summary>
        /// Paired with CloseConnectionforBatchProcess; both take only the session, so they hold no
        /// batch data themselves.
        /// </summary>
        bool OpenConnectionforBatchProcess(CSessionAuthenticationInfo SessionAuthenticationInfo);

        bool CloseConnectionforBatchProcess(CSessionAuthenticationInfo SessionAuthenticationInfo);

		bool		UpdateUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			CUserData UserData);

		/// <summary>
		/// Two DeleteUser overloads exist: this one takes the full CUserData, the next one only the
		/// numeric ID.
		/// </summary>
		bool		DeleteUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			CUserData UserData);

		bool		DeleteUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			uint uiUserID);

		/// <summary>
		/// Takes the candidate PIN together with a user ID.
		/// </summary>
		bool		IsUserPINUnique(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			string sNewPIN, 
			uint uiUserID);
		
		bool		IsUserAnOperator(
			CSessionAuthenticationInfo AuthInfo,
			uint uiUserID);

		bool		SetUserValidityPeriodExpired(
			CSessionAuthenticationInfo sessionInfo, 
			uint uiUserID,
			bool bExpired);

		bool		SetUserStatusValid(
			CSessionAuthenticationInfo sessionInfo, 
			uint uiUserID,
			bool bValid);

		/// <summary>
		/// An overload below narrows the same operator list to one user group ID.
		/// </summary>
		DataTable	GetUsersOperators(
			CSessionAuthenticationInfo sessionInfo);

        DataTable GetUsersOperators(
            CSessionAuthenticationInfo sessionInfo, uint userGroupId);

		DataTable	GetMasterUserBasicInfo(
			CSessionAuthenticationInfo sessionInfo);

        bool doesUserExists(
            CSessionAuthenticationInfo sessionInfo, 
            string strFirstName, 
            string strLastName,
            ref int UserID);

        /// <summary>
        /// The ArrayList is untyped, so the signature does not fix the element type of the IDs.
        /// </summary>
        bool BulkDeleteUsers(CSessionAuthenticationInfo sessionInfo, ArrayList UserIDList);

        /// <summary>
        /// The PINs are filled into a caller-supplied Hashtable passed by ref.
        /// </summary>
        bool LoadUserPins(CSessionAuthenticationInfo sessionInfo, ref Hashtable HUserPins);

        bool LoadAvailablePINs(CSessionAuthenticationInfo sessionInfo, ref StringCollection sc);

        /// <summary>
        /// The users and cards arrive as two separate untyped ArrayLists.
        /// </summary>
        bool BulkBatchEnroll(CSessionAuthenticationInfo sessionInfo, ArrayList usersArray, ArrayList cardsArray);

        #region Methods for sol 142

        /// <summary>
        /// The master user's ID is returned through MasterUserID.
        /// </summary>
        bool GetMasterUser(CSessionAuthenticationInfo SessionInfo, ref uint MasterUserID);

        #endregion Methods for sol 142
        System.Data.DataTable GetUserTypeList(CSessionAuthenticationInfo SessionInfo);
        System.Data.DataTable GetSpecificAccessUserTypeList(CSessionAuthenticationInfo SessionInfo);

        /// <summary>
        /// This method checks if the master user is assigned to the door group
        /// </summary>
        /// <param name="uiUserID">UserId</param>
        bool IsMasterUserAssignedToDoorGroup(uint uiUserID);

        /// <summary>
        /// The name is returned through sUserTypeName, in the same way GetUserGroupNameByID returns
        /// a group name.
        /// </summary>
        bool GetUserTypeNameByID(
            CSessionAuthenticationInfo SessionInfo,
            uint uiUserTypeID,
            ref string sUserTypeName);
    }
	#endregion
}
