using System;
using System.Data;
using System.Collections;

using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.EPLEX.BLayer.MagCardTools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
	public interface IEPLEXCardsManagement
	{
		//Make the separate SiteCmd Mag Card for the E7700
		bool MakeE7100SiteCmdCard
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			eEplexMagCardTypes CardType,
			ref byte [] cardData );

		//Make the Separate FactoryCmd Mag Card for the E7700
		bool MakeE7100FactoryCmdCard
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			eEplexMagCardTypes CardType,
			ref byte [] cardData );

		// Make config data for the ZAC card
		bool MakeZACCard
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			int zac, ref byte [] cardData );

		// DOes not modify the DB but re curits the iclass card
		bool DeleteCard(
			EPlexKeycardTypes eCardType, 
			byte[] CardData);

		// This method should return the last sequence number of the card factoering in the grace periond , delete data and card count
		// When this func succedds you could use dttable outTable.Rows[0] values Action 0 Program 1 Delete 2 and/or Delete and Program
		// Card count value = 0 if there are no active cards to inactivate = 1 if you need to delete 1 active
		bool GetActiveDESFireCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			EPlexKeycardTypes eCardType,
			uint uiCardCount,
			ref DataTable outTable);

		// Checks the information with database if there is no card with the same 
		//value found return false and if found return true along with user information
		bool IsFASCNAlreadyActive(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			string sFASCN,
			string sPIVSerialNumber,
			ref DataTable outTable);

		// Need ot have uiUserAssigned out 
		bool IsProxCardDataAlreadyActive(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			byte[] HIDCardData,
			ref uint uiUserAssigned);

		// return the last sequence number
		bool GetActiveProxCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			ref DataTable outTable);

		//Get all cards
		DataTable GetAllCardsByUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID);

		// Delete All Cards
		bool DeleteAllCardsByUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID);

		// Get all active keycards for this user with specific card type
		bool GetAllUserActiveKeycardsMinInfo(
			CSessionAuthenticationInfo sessInfo,
			EPlexKeycardTypes eCardType,
			ref Hashtable retInfo);

		// Gets all active Prox and Iclass cards for verify card data
		bool GetAllActiveCards(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			ref DataTable dtIClass, ref DataTable dtProx);

		//check if there are any active cards that are not 26 bit
		bool CheckForNon26BitProx(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			out bool cardsFound);

		// Checks the information with database if there is no card with the same value found return false
		// If the card data is found return true along with the user id
		// Will return false if the found card is already assigned to the user that we are scanning for
		bool IsSmartCardDataAlreadyActive(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			byte[] SmartCardData,
			uint UserID, // UserID being added/modified
			out uint FoundUserID, // if called from modify, this will be the last user to use the card
			out string FoundFirstName,
			out string FoundLastName);

		//Set the card data format 
		enumCardDataFormat SetCardDataFormat
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			EncoderAction eEncoderAction,
			eSolitaireMagCardTypes eGUICardType,
			ref byte[] CardData,
			ref TCardDataInfo CardDataInfo);

		/// <summary>
		/// Same as the overload above plus a system-type byte, so callers that know the lock system
		/// can pass it without a separate call.
		/// </summary>
		enumCardDataFormat SetCardDataFormat
			(CSessionAuthenticationInfo SessionAuthenticationInfo,
			EncoderAction eEncoderAction,
			eSolitaireMagCardTypes eGUICardType,
			ref byte[] CardData,
			ref TCardDataInfo CardDataInfo,
			byte SysType);

		//Get bitting
		bool GetBitting(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			int CardType,
			ref uint nBitting);

		//Check if this bitting exists in the database
		bool CheckIfBittingExists(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			int CardType,
			uint BittingNumber,
			int countrec,
			ref bool bExists);

		//Dataset random data for facility places
		bool GetMagCardPlaceList(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			eSolitaireMagCardTypes ePlace,
			ref DataTable dt);

		//Save mag card (reset, reset-coounter, delete factory, delete memory, and program) 
		bool SaveMagCard(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			ref TCardDataInfo CardDataInfo);

		// Retrieve card information
		bool GetMagCardInfo(
			ref TCardDataInfo CardDataInfo, 
			ref DataTable dt);

		// This func will return error if the site id requested from reader is different from the one created with in this machine
		bool Get950SiteInfo( ref DataTable dtSiteInfo );

		// Save the Card Data
		bool AddCard
			( CSessionAuthenticationInfo SessionAuthenticationInfo,  
			CCardData CardData );

		// This Method should return the last value of the sequence from db plus grace the CardCount 1 indicates if there is already active card false there is no active card
		bool GetActiveFIPSCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			uint uiUserID, 
			ref DataTable outTable,
			ref uint uiFIPSSequenceNumber );

		// This Method should return the card count of 0 if no permanent card = 1 if there is a permanent card
		bool GetActivePermanentDESFireCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			ref DataTable outTable,
			ref int iCardCount );
			
		// Gets the last created and deactivated maintenance card
		bool GetLastMaintenanceCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			EPlexKeycardTypes eCardType,
			ref DataTable outTable);
		
		/// <summary>
		/// The user id comes back through the ref argument; read it only when the method returns
		/// true, since on false it may still hold the caller's value.
		/// </summary>
		bool GetUserIDByActiveFASCN(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			string sFASCN,
			ref uint uiUserID );

		// InactivateAllCardsForThisUserByCardType
		bool InactivateAllCardsForThisUserByCardType(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			EPlexKeycardTypes eCardType);

		// Get the DESFireCard Information for the System cards
		bool GetDESFireCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiCardID,
			ref DataTable outTable);

		//	If Vehicle with Smart Card - Is it Active
		bool GetActiveSmartCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			ref DataTable outTable);

		//	Get User ID By Prox Card Data
		bool GetUserIDByActiveProxCard(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			byte[] HIDCardData,
			ref uint uiUserID);

		/// <summary>
		/// Matches on the raw smart-card bytes, so the bytes must be laid out exactly as they were
		/// stored when the card was issued.
		/// </summary>
		bool GetUserIDByActiveSmartCard(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			byte[] SmartCardData,
			ref uint uiUserID );

		// Get Active card info 
		bool GetActiveMagCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			ref DataTable outTable);

		// Revive Perm Mag Card for NOVA phase I if the user has a Perm active card found 
		bool ReEnableExistingPermMagCard(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID);

		//Delete all cases where this mag user ida used
		bool UsersUsingThisMagID(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			int MagUserIDField, 
			out DataTable UsersWithThisCard);

		//Get Active card info 
		bool DeleteActiveMagCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			EPlexKeycardTypes eCardType);

		//InactivateAllMagCardsForThisUser
		bool InactivateAllMagCardsForThisUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID);

		//Get user mag card info
		bool GetUserMagCardInfo(
			CSessionAuthenticationInfo SessionAuthenticationInfo,
			uint uiUserID,
			ref DataTable outTable);

		//Inactivate ieach smart card
		bool InactivateAllSmartCardsForThisUser(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			uint uiUserID, int CardType);

		//Get Highest Mag card id ant tell me if its thru card delivery or issuance process
		bool GetHighestMagCardID(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			out int HighestMagCardID);

		//Get Highest Mag card id ant tell me if its thru card delivery or issuance process
		bool GetHighestMagCardCount(
			CSessionAuthenticationInfo SessionAuthenticationInfo, 
			out int HighestMagCardCount);

		//Get the card type list for bind
		DataTable GetCardTypeList(
			CSessionAuthenticationInfo sessionInfo);

		/// <summary>
		/// The name comes back through the ref string; if the call fails, the caller's string may
		/// be left unchanged.
		/// </summary>
		bool GetCardTypeNameByID(
			CSessionAuthenticationInfo sessionInfo,
			uint uiCardTypeID,
			ref string sCardTypeName);

	}  //end of public interface IEPLEXCardsManagement
}
