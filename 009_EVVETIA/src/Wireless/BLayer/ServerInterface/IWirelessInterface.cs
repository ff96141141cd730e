using System;
using System.Collections;
using System.Data;
using System.Net;
using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.Wireless.BLayer.WirelessTools;

namespace EVVETIA.Wireless.BLayer.ServerInterface
{
	#region Interface used on the Server
	//!This interface defines the methods implemented (and used) on the SERVER ONLY

	public interface IWirelessInterface
	{
		/// <summary>
		/// The built message bytes come back through bMessage.
		/// </summary>
		bool				GetRequestRouterIdentificationMessage(
			CSessionAuthenticationInfo SessionInfo,
			int nGatewayID,
			ref byte[]	bMessage);

		/// <summary>
		/// Takes no session authentication info, unlike most members of this interface.
		/// </summary>
		bool				GetRequestInternalStatusMessage(
			int GatewayID, 
			InternalGatewayStatus	eStatus, 
			ref byte[] bMessage);

		/// <summary>
		/// The gateways come back through dtBusyGateways; the return value is only the success
		/// flag.
		/// </summary>
		bool                GetGatewayBusyWithFWUpdate(
			CSessionAuthenticationInfo SessionInfo, 
			ref DataTable dtBusyGateways);

		//!Is sent by the Server component if the GW was at this moment used for transmission.
		bool                IsGatewayReady( 
			CSessionAuthenticationInfo SessionInfo,
			ushort GatewayID);

		/// <summary>
		/// Used only to check connectivity; takes no arguments.
		/// </summary>
		bool                Test();

		/// <summary>
		/// status is a raw uint here and not an enum.
		/// </summary>
		bool                GatewayStatusChange (
			CSessionAuthenticationInfo SessionInfo,
			uint GatewayDeviceID,
			uint status);

		/// <summary>
		/// TransactionStatus gives the reason the message was dropped.
		/// </summary>
		bool				NotifyMessageDiscarded(
			CSessionAuthenticationInfo SessionInfo,
			uint			TransactionID,
			eTransactionStatus TransactionStatus);

		bool				NotifyMessageDeliveredToGateway(
			CSessionAuthenticationInfo SessionInfo,
			uint TransactionID);

		/// <summary>
		/// Flags the transaction with this ID as invalid.
		/// </summary>
		bool				NotifyInvalidMessage(CSessionAuthenticationInfo SessionInfo,
			uint			TransactionID);

		//!Get an XDHSP message from the server.

		XDHSP				GetXDHSPMessage(
			CSessionAuthenticationInfo objSessionInfo,
			byte[]	FullStreamFromGateway,
			string CalledID,
			ref bool bResult);

		/// <summary>
		/// Builds the message bytes from the wizard device info and returns them through bMessage.
		/// </summary>
		bool                GetGatewayConfigurationMessage(
			CSessionAuthenticationInfo SessionInfo,
			CGatewayRouterWizardInfo deviceInfo,
			ref byte[] bMessage);

		/// <summary>
		/// Same pattern as the configuration message: the bytes come back through bMessage.
		/// </summary>
		bool                GetGatewayRebootMessage(
			CSessionAuthenticationInfo SessionInfo,
			CGatewayRouterWizardInfo deviceInfo,
			ref byte[] bMessage);

		#region Wireless Auditing methods.

		/// <summary>
		/// Both results come back through the ref parameters; takes no session authentication info.
		/// </summary>
		bool GetLastAlarm(ref DateTime LastAlarmDateTime, ref AuditEvents5700 LastLockEventIDAlarm);
		//!Get the Operator name from the Operator ID
		string GetOperatorNameFromOperatorId(
			uint	lOperatorID);
		//!Get the Operator name from the Transaction DevID value
		string GetOperatorNameFromTransactionDeviceId(
			uint transactionId);
		//!Get the Operator name from the Transaction RequestID value
		string GetOperatorNameFromTransactionRequestId(
			uint transactionId);
		//!Get the important information about the operator based on his/her PIN number
		bool GetOperatorInfoForPIN(
			string PIN,
			ref DataTable outTable,
			bool activeUser);

		//!Get the Locks/Hubs info
		bool GetHubsList(
			ref DataTable outTable,
			CSessionAuthenticationInfo SessionInfo);
		/// <summary>
		/// Unlike GetHubsList, the output table comes last here.
		/// </summary>
		bool GetHubsListByType(
			eDeviceTypes hubType, 
			CSessionAuthenticationInfo SessionInfo,
			ref DataTable outTable);
		//!Get the Locks/Hubs info
		bool GetHubsDoorsList(
			int hubID,
			CSessionAuthenticationInfo SessionInfo,
			ref DataTable outTable);
		/// <summary>
		/// arHubIDs is an untyped ArrayList holding the hubs to include.
		/// </summary>
		bool GetTheseHubsDoors(
			ArrayList arHubIDs,
			CSessionAuthenticationInfo SessionInfo,
			ref DataTable outTable);

		/// <summary>
		/// Puts outTable first and takes the session last, an order different from most members.
		/// </summary>
		bool IsGatewayUSBExistAndDifferentFromHubID(
			ref DataTable outTable,
			int HubID,
			CSessionAuthenticationInfo SessionInfo);
		
		/// <summary>
		/// Get the information about Hub/Lock setting.
		/// </summary>
		/// <param name="outTable">out parameter - DataTable</param>
		/// <param name="HubID">HubID</param>
		/// <param name="SessionInfo">CSessionAuthenticationInfo structure</param>
		/// <returns>True if the retrieve was successful</returns>
		bool GetHubSettingsInfo(
			ref DataTable outTable,
			uint HubID,
			CSessionAuthenticationInfo SessionInfo);

		/// <summary>
		/// Get the Hub Settings Information
		/// </summary>
		/// <param name="MAC">The unique serial number of the Hub MAC address</param>
		/// <param name="hubInfo">The Hub information is returned in this parameter</param>
		/// <param name="SessionInfo">CSessionAuthenticationInfo structure</param>
		/// <returns>Returns true on success.</returns>
		bool GetHubSettingsInfo(
			string MAC,
			ref CHub hubInfo,
			CSessionAuthenticationInfo SessionInfo);

        /// <summary>
        /// hubID is a UInt16, narrower than the other hub ID parameters.
        /// </summary>
        bool GetHubName(UInt16 hubID,ref string hubName);
		
		/// <summary>
		/// bBulkMessage tells the call whether the audit came as part of a bulk message.
		/// </summary>
		bool SaveWirelessLockAudit(
			CLockAuditInfo DoorAuditInfo,
			bool bBulkMessage);


		/// <summary>
		/// This member's name is spelled as it stands; implementers must match it exactly.
		/// </summary>
		DataTable GetLocAuditkEvents(
			CSessionAuthenticationInfo SessionInfo);

		/// <summary>
		/// Takes no session authentication info.
		/// </summary>
		DataTable GetDevices();

		/// <summary>
		/// Takes no session authentication info.
		/// </summary>
		System.Data.DataSet GetDashboardInfo();

		/// <summary>
		/// The network-map queries each return a DataSet and take the session info.
		/// </summary>
		System.Data.DataSet GetGatewaysForNetworkMap(
			CSessionAuthenticationInfo SessionInfo);

		System.Data.DataSet GetDoorListForNetworkMap(
			CSessionAuthenticationInfo SessionInfo);

		System.Data.DataSet GetRogueLocksForNetworkMap(
			CSessionAuthenticationInfo SessionInfo);

		System.Data.DataSet GetLostRoutersForNetworkMap(
			CSessionAuthenticationInfo SessionInfo);

		/// <summary>
		/// Limits the map to one gateway.
		/// </summary>
		System.Data.DataSet	GetNetworkMapForGateway(
			CSessionAuthenticationInfo SessionInfo,
			int GatewayID);

		/// <summary>
		/// The result comes back through outTable; DoorList is untyped.
		/// </summary>
		bool GetDoorNameAndZACs(System.Collections.ArrayList DoorList,
			ref DataTable outTable);

		/// <summary>
		/// The new value comes back through retZAC.
		/// </summary>
		bool GenerateNewZAC(CSessionAuthenticationInfo sessInfo, ref uint retZAC);

		/// <summary>
		/// This member's name is spelled as it stands; implementers must match it exactly.
		/// </summary>
		CDashboardMessage GetIntialDashboard(
			CSessionAuthenticationInfo SessionInfo);

		/// <summary>
		/// Returns the emergency state of the whole system.
		/// </summary>
		CSystemEmergencyStateMessage GetCurrentSystemState(
			CSessionAuthenticationInfo SessionInfo);
		/// <summary>
		/// Returns a DataSet for the progress log.
		/// </summary>
		System.Data.DataSet GetProgressLogData(
			CSessionAuthenticationInfo SessionInfo);
		/// <summary>
		/// Returns a DataSet for the live events.
		/// </summary>
		System.Data.DataSet GetLiveEventsData(
			CSessionAuthenticationInfo SessionInfo);
		/// <summary>
		/// IsGateway says whether HubID refers to a gateway or to a hub.
		/// </summary>
		bool UpdateHubName(
			CSessionAuthenticationInfo info,
			string HubName,
			int HubID,
			bool IsGateway);

		/// <summary>
		/// Looks up a hub by MAC address within one gateway; MacAdress is named as it stands.
		/// </summary>
		System.Data.DataTable GetHubForMAC(
			CSessionAuthenticationInfo SessionInfo,
			int GatewayID,
			string MacAdress);

		/// <summary>
		/// Looks up a hub by node ID within one gateway.
		/// </summary>
		System.Data.DataTable GetHubForNodeID(
			CSessionAuthenticationInfo SessionInfo,
			int GatewayID,
			int NodeID);

		/// <summary>
		/// Looks up a device by device ID within one gateway.
		/// </summary>
		System.Data.DataTable GetDeviceForDeviceID(
			CSessionAuthenticationInfo SessionInfo,
			int GatewayID,
			int DeviceID);

		/// <summary>
		/// Lists the door groups that can be put into an emergency mode.
		/// </summary>
		System.Data.DataSet GetDoorGroupsForEmergency(
			CSessionAuthenticationInfo SessionInfo
			);

		/// <summary>
		/// Lists the door groups already in an emergency mode.
		/// </summary>
		System.Data.DataSet GetDoorGroupsAlreadyInEmergency(
			CSessionAuthenticationInfo SessionInfo);

		/// <summary>
		/// DGPassage and DGLockdown are untyped lists of the door groups for each mode.
		/// </summary>
		bool UpdateWirelessSettings(
			CSessionAuthenticationInfo SessionInfo,
			EEmergencyMode EMode,
			bool AllowLevel3Lockdown,
			bool AllowLevel3Passage,
			System.Collections.ArrayList DGPassage,
			System.Collections.ArrayList DGLockdown
            ,EPlexEmergencyLockdownOverrideOptions eEmergencyOverrideOption
            );


		#endregion

		/// <summary>
		/// Cancels transactions older than the given number of hours.
		/// </summary>
		bool CancelTransactions(int iOlderThenNoOfHours);

		/// <summary>
		/// Checks whether a transaction of this command type is active for any of the listed doors.
		/// </summary>
		bool IsActiveTransaction(
			System.Collections.Generic.List<int> doorIdList,
			eWirelessCommandType commandType);

		/// <summary>
		/// Takes no arguments; reports whether any programming is active.
		/// </summary>
		bool IsAnyProgrammingActive();

		/// <summary>
		/// The status message bytes come back through bMessage.
		/// </summary>
		bool GetDeliveryInternalStatusMessage(
			int GatewayID,
			XDHSP_MessageDeliveryStatus.eDeliveryStatus eStatus,
			ref byte[] bMessage);

		/// <summary>
		/// The result and the server's address and name all come back through the ref parameters.
		/// </summary>
		bool IsClientOnServerStation(
			IPAddress clientAddress,
			ref bool bOnServerStation,
			ref IPAddress serverAddress,
			ref string serverName);

		/// <summary>
		/// Both reporting intervals come back through the ref parameters; the names give the units.
		/// </summary>
		bool GetHubConfigFileSettings(
			ref int RSSIReportingMinutesVal,
			ref int StatusReportingHoursVal);

		//Wizard related methods
		bool EnableHMSUSBCommunication(bool bEnable);
		//! Check if HMS on the server is active.
		bool IsHMSServiceActive();

		/// <summary>
		/// DeviceID comes back through the ref parameter.
		/// </summary>
		bool UpdateCommunicationDevice(CSessionAuthenticationInfo sessInfo, CGatewayRouterWizardInfo deviceInfo, ref int DeviceID);
		/// <summary>
		/// Tells the HMS to reload its list of USB gateways.
		/// </summary>
		bool SignalHMSReloadUSBGatewayList(
			CSessionAuthenticationInfo sessInfo);
	}
	#endregion

	#region Interface used on the HMS
	//!This interface defines the methods implemented on the HMS

	public interface IWirelessInterfaceHMS2SERVER
	{
		//!Server Communication Interface functionality
		GEN.Tools.EVVETIATools.eMonRetCodes SendPQueueObjectToServer(
			GEN.Tools.PQueueObject PQueueMsg);


		//!Mainly used to check for version compatibility.
		/*!Returns false if version is older than the server supported version.
				*/
		bool    GetServerVersion(ref string sServerVersion);

		//!Test method.
		/*!Used to test the connectivity between the HMS and the SERVER
				*/
		bool    Test();
	}
	#endregion

	#region Server interface used by HMS

	/// <summary>
	/// Contract that lets the server call the HMS; it pairs with the HMS-to-server interface.
	/// </summary>
	public interface IWirelessInterfaceSERVER2HMS
	{
		//!Server Communication Interface functionality
		GEN.Tools.EVVETIATools.eMonRetCodes SendPQueueObjectToHMS(
			GEN.Tools.PQueueObject PQueueMsg);

		//When the Wizard is about to finish the HMS should be informed about it.
		bool EnableHMSUSBCommunication(bool bEnable);

		//if the HMS was stopped the wizard should know.
		bool IsHMSServiceActive();
	}

	#endregion

	#region Wireless Web Service Interface.
	/// <summary>
	/// With REAR support for K1K lock, no need to use wirless web service, 
	/// Use Remote WCF instead
	/// </summary>
	public interface IWirelessWebServiceAPI
	{
		/// <summary>
		/// Test message text comes back through Message.
		/// </summary>
		bool Test(ref string Message);

		//Wireless Commands
		CWirelessReturnStatus Unlock(string DoorName);
		/// <summary>
		/// iCommandType is an enum even though its name carries an i prefix.
		/// </summary>
		CWirelessReturnStatus SendEmergencyCommand(DataTable dtDoors, eWirelessCommandType iCommandType);
		/// <summary>
		/// The doors come back through the DoorInfo array.
		/// </summary>
		CWirelessReturnStatus GetDoorList(ref CDoorInfo[] DoorInfo);
		/// <summary>
		/// Same name as a member of IWirelessInterface, but this one returns CWirelessReturnStatus.
		/// </summary>
		CWirelessReturnStatus GetHubsDoorsList(ref DataTable DoorInfo);
	}
	#endregion
}
