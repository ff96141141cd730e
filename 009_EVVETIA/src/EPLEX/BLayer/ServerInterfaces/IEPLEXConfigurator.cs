using System;
using System.Linq;
using System.Data;
using System.Collections;
using System.Runtime.CompilerServices;
using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.GEN.Tools;
using System.Globalization;



namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    public interface IEPLEXConfigurator
    {
        /// <summary>
        /// Clear the eplexservice temporary log
        /// </summary>
        void ClearTraceFile();
        bool Is1stLogin();

        /*LockTypeNames table related functions*/
        string GetApplicationName();

        /// <summary>
        /// Both strings are passed by ref and are outputs; use them only when the call returns
        /// true.
        /// </summary>
        bool GetApplicationInfo(ref string strMachineName, ref string strAppPath);


        string GetSiteName();


        /*EPLEXConfigurator license table*/
        bool IsLicenseEnabled();

        string GetSerialNumber();

        EPlexLicenseTypes GetLicenseType();

        /// <summary>
        /// Takes the enabled flag and license type as arguments rather than reading them itself, so
        /// callers normally pass the results of IsLicenseEnabled and GetLicenseType.
        /// </summary>
        bool VerifyLicenseVersion(bool bLicenseEnable, EPlexLicenseTypes eLicenseType);

        string GetNumberOfSeats();

        /*EPlexConfigurator's SiteInfo table*/
        EPlexApplicationTypes GetApplicationType();
        void SetApplicationType(EPlexApplicationTypes AppTypeVal);

        string GetStartDate();

        bool SetStartDate(string val);

        int GetDayCounter();

        bool SetDayCounter(int val);

        /// <summary>
        /// This method returns the site hotel code of the selected site
        /// that is saved in the eplexservice memory.
        /// </summary>
        /// <param name="ulSessionTicket"> session ticket</param>
        /// <returns> string, the hotel code as it's been edited by the user </returns>
        string GetHotelCode(ulong ulSessionTicket);

        /*TimeFormats table*/
        EPlexTimeFormat GetTimeFormat(CSessionAuthenticationInfo SessionAuthenticationInfo, ref string sCustomFormatTime);


        EPlexTimeFormat GetTimeFormat(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /*DateFormats table*/
        EPlexDateFormat GetDateFormat(CSessionAuthenticationInfo SessionAuthenticationInfo, ref string sCustomFormatDate);


        EPlexDateFormat GetDateFormat(CSessionAuthenticationInfo SessionAuthenticationInfo);


        /*LockTypes table*/
        bool IsWirelessDoor(uint doorId, CSessionAuthenticationInfo SessionAuthenticationInfo);

        #region Combo Box Content

        System.Data.DataTable GetLockTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        /// <summary>
        /// The five flags select which credential technologies are enabled; the overload below
        /// takes only the session.
        /// </summary>
        System.Data.DataTable GetEnterpriseLockTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo, bool PINOnlyEnabled ,bool ProxCardEnabled ,
                                           bool SmartCardEnabled , bool SolitaireEnabled, bool MAGEnabled
                                          );

        System.Data.DataTable GetEnterpriseLockTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        string GetThisLockTypeName(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                   uint TypeID);



        System.Data.DataTable GetLockFunctionTypes(
                                                    CSessionAuthenticationInfo SessionAuthenticationInfo,
                                                    int AppType
                                         );


        string GetThisLockFunctionTypeName(
                                    CSessionAuthenticationInfo SessionAuthenticationInfo,
                                    LockFunctionType type
                                   );



        System.Data.DataTable GetThisLockPossibleFunctions(
                                                    CSessionAuthenticationInfo SessionAuthenticationInfo,
                                                    LockFunctionType LockFuncType
                                         );




        System.Data.DataTable GetSmartCardTypes(CSessionAuthenticationInfo sessionInfo);

        System.Data.DataTable GetEnabledEnterpriseCardTypes(
                                                    CSessionAuthenticationInfo SessionAuthenticationInfo
                                                    );



        System.Data.DataSet GetMagcardDefinitions(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );


        System.Data.DataSet GetSolitaireTimezones(
                                   CSessionAuthenticationInfo SessionAuthenticationInfo
                                  );


        /// <summary>
        /// get the track number and total of tracks that the mag encoder device manage
        /// </summary>
        /// <param name="SessionAuthenticationInfo"></param>
        /// <param name="nTrack"></param>
        /// <param name="nTotalOfTracks"></param>
        /// <returns></returns>
        bool GetMagEncoderTrackInfo(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                     ref int nTrack, ref int nTotalOfTracks);


        bool GetMagEncoderInfo();




        /// <summary>
        /// the magcard table hold two tracks, the function handle one track at
        /// a time send it to db
        /// </summary>
        /// <param name="dtMagcardDefinitions"></param>
        /// <param name="nTrack"></param>
        /// <returns></returns>
        bool SaveMagcardDefinitions(
                                    CSessionAuthenticationInfo SessionAuthenticationInfo,
                                    ref    System.Data.DataTable dtMagcardDefinitions, int nTrack);


        /*site credential table*/
        System.Data.DataTable GetSiteCredentialTypes(
                                               CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );


        System.Data.DataTable GetSiteCredentials(
                                                CSessionAuthenticationInfo SessionAuthenticationInfo
                                         );

        System.Data.DataTable GetMasterCredentials(
                                                    CSessionAuthenticationInfo SessionAuthenticationInfo
                                                    );



        System.Data.DataTable GetMasterDetailCredentials(
                                                     CSessionAuthenticationInfo SessionAuthenticationInfo
                                                    );


        /*userTypes table*/
        System.Data.DataTable GetUserTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        /// <summary>
        /// availID is passed by ref and is only an output slot; read it after checking the bool
        /// result, because the result is what tells the caller whether a value was written.
        /// </summary>
        bool GetLowestUnusedMagID(CSessionAuthenticationInfo SessionAuthenticationInfo, bool bEnforceImportRules, ref int availID);



        string GetThisUserTypeDescription(
                                          CSessionAuthenticationInfo SessionAuthenticationInfo,
                                          EPlexUserTypes userType
                                         );

        /*OperatorLevels table*/
        System.Data.DataTable GetOperatorLevels(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );
        /*CardTypes table*/
        System.Data.DataTable GetCardTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        /*AssuranceLevels table*/
        System.Data.DataTable GetAssuranceLevels(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        string GetThisAssuranceLevelName(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo, uint LevelID
                                          );
        /*Credentials table*/
        System.Data.DataTable GetCredentials(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        string GetThisCredentialName(
                                     CSessionAuthenticationInfo SessionAuthenticationInfo,
                                     int CredID
                                    );

        /*passageModeTypes table*/
        System.Data.DataTable GetPassageModeTypes(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo,
                                           bool bForAlwaysSched
                                          );

        string GetThisPassageModeTypeName(CSessionAuthenticationInfo SessionAuthenticationInfo, uint PMTypeID);

        /*UserPrivileges table*/
        System.Data.DataTable GetUserPrivileges(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );

        /*Keys table*/
        System.Data.DataTable GetKeys(
                                           CSessionAuthenticationInfo SessionAuthenticationInfo
                                          );
        /*DaylightTime*/
        DaylightTime GetServerDST(
                                  CSessionAuthenticationInfo SessionAuthenticationInfo
                                 );

        /*CA certificates*/
        System.Data.DataTable GetCACertificats(
                                              CSessionAuthenticationInfo SessionAuthenticationInfo
                                              );

        #endregion Combo Box Content


        #region  system config data
        DataTable GetSystemDefaultDoorGroupAttributes(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /// <summary>
        /// outTable[0] = systemDefaults, outTable[1] = InstallerSupport
        /// </summary>
        /// <param name="SessionAuthenticationInfo"></param>
        /// <param name="outTable"></param>
        /// <returns></returns>
        bool GetSystemSettings(CSessionAuthenticationInfo SessionAuthenticationInfo, ref  DataTable outTable);


        bool GetSystemSetupData(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                 ref CSystemSetupData cSystemSetupData);



        bool SetSystemSettings(CSessionAuthenticationInfo SessionAuthenticationInfo,
                               CSystemSetupData cSystemSetupData);

        bool SetMasterCredentialTypeID(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                       CSystemSetupData cSystemSetupData);


        /// <summary>
        /// get the master cred ptr entry from sitecredentialtable(may be not exists)
        /// </summary>
        /// <param name="SessionAuthenticationInfo"></param>
        /// <param name="uiMasterCredentialTypeID"></param>
        /// <returns></returns>
        bool GetMasterCredentialTypeID(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                              ref uint uiMasterCredentialTypeID);


        bool GetPINLength(CSessionAuthenticationInfo SessionAuthenticationInfo,
                              ref uint uiPINLength);

     
        #endregion  system config data





        /// <summary>
        /// form operators he filter sysop and tempOp 
        /// </summary> 
        /// <returns></returns>
        int GetOperatorsCount();

        /// <summary>
        /// get number of operator by level which the operator split a<d b<ld
        /// </summary>
        /// <param name="levelId"></param>
        /// <param name="ulSessionTicket"></param>
        /// <returns></returns>
        int GetOperatorsCount(int levelId, ulong ulSessionTicket);



        /// <summary>
        /// This function calculates and returns the values of the various
        /// door group types with which to fill the License dialog window.
        /// </summary>
        /// <returns></returns>
        Hashtable hDoorCountByType(CSessionAuthenticationInfo SessionAuthenticationInfo);




        /// <summary>
        /// Takes both the session object and a separate session ticket, so both must be supplied.
        /// </summary>
        System.Data.DataTable GetOperators(
                                  CSessionAuthenticationInfo SessionAuthenticationInfo, ulong ulSessionTicket
                                 );

        /// <summary>
        /// This is the only operator call that takes no session object, since there is no operator
        /// to log in as before the first one exists; Is1stLogin tells whether this path applies.
        /// </summary>
        bool CreateFirstUserOperator(

                                    CSystemSetupData cSiteData,
                                    CUserData cUserData,
                                    COperatorData cOperatorData
                                    );



        /// <summary>
        /// isNew chooses between adding and updating, so it must match whether the operator already
        /// exists.
        /// </summary>
        bool SetOperator(
                         CSessionAuthenticationInfo SessionAuthenticationInfo,
                         COperatorData cOperatorData,
                         bool isNew
                        );


        /// <summary>
        /// Following's business rules, operator is still physically removed from the
        /// Db, if it's privilege level is below critical level.
        /// </summary>
        /// <param name="SessionAuthenticationInfo"></param>
        /// <param name="cOperatorData"></param>
        /// <returns></returns>
        bool DeleteOperator(CSessionAuthenticationInfo SessionAuthenticationInfo,
                             COperatorData cOperatorData);

        /*EVVETIAMonitoring methods*/

        /// <summary>
        /// This method Logs In a operator. 
        /// </summary>
        /// <param name="login"> Login string.</param>
        /// <param name="password">Password string.</param>
        /// <param name="SessionAuthenticationInfo"> object information.</param>
        /// <param name="newSession"> It is a flag, whether it's a new or existing session.</param>
        /// <returns>eMonRetCodes enum value</returns>
        EVVETIATools.eMonRetCodes Login(string login, string password, ref CSessionAuthenticationInfo SessionAuthenticationInfo, bool newSession);

        /// <summary>
        /// This overload adds RunInMonitoringMode; the four-argument overload above has the same
        /// login, password, session and newSession inputs without that flag.
        /// </summary>
        EVVETIATools.eMonRetCodes Login(string login, string password, ref CSessionAuthenticationInfo SessionAuthenticationInfo, bool newSession ,bool RunInMonitoringMode);

        /// <summary>
        /// This method Logs Out a user and removes it from the system.
        /// </summary>
        /// <param name="SessionAuthenticationInfo">Object Information.</param>
        /// <returns>eMonRetCodes enum value</returns>
        EVVETIATools.eMonRetCodes Logout(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /// <summary>
        /// This method return true if server's connection to database is ready.
        /// </summary>
        /// <returns>bool</returns>
        bool GetIsEPlexServiceReady();



        /// <summary>
        /// Passed by ref like Login, so the session object the caller holds may be replaced.
        /// </summary>
        EVVETIATools.eMonRetCodes IsResetMasterUser(string login, string password, ref CSessionAuthenticationInfo SessionAuthenticationInfo);


        /// <summary>
        /// Takes passNo in addition to login and password; GetPassNo below is the only member of
        /// this contract that returns a pass number.
        /// </summary>
        EVVETIATools.eMonRetCodes LoginResetMasterUser(string login, string password, string passNo, 
                                             ref CSessionAuthenticationInfo SessionAuthenticationInfo);


        int GetPassNo();

        #region  emegrency
        bool IsOperatorLevel3RemotePassageEnabled(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /// <summary>
        /// Returns the Current Emergency mode as set in Eplexservice memory.
        /// </summary>
        /// <param name="SessionAuthenticationInfo"></param>
        /// <returns></returns>
        EEmergencyMode GetCurrentEmergencyMode(CSessionAuthenticationInfo SessionAuthenticationInfo);

        bool IsOperatorLevel3RemoteEmergencyEnabled(CSessionAuthenticationInfo SessionAuthenticationInfo);
        #endregion

        /// <summary>
        /// verify if Wireless is enable for this Comfiguration
        /// </summary>
        /// <param name="sessInfo"></param>
        /// <param name="WirelessEnabled"></param>
        /// <returns></returns>
        bool IsSystemWirelessEnabled(CSessionAuthenticationInfo sessInfo, ref bool WirelessEnabled);

        DataTable GetLanguages(CSessionAuthenticationInfo sessInfo);



        /// <summary>
        /// iReSeedVal is a long, so values beyond the int range can be passed; sTableName names the
        /// table whose identity field is reseeded.
        /// </summary>
        bool ReSeedIdentityField(CSessionAuthenticationInfo sessInfo, string sTableName, long iReSeedVal);

        bool bSystemHasDataEntered(CSessionAuthenticationInfo SessionAuthenticationInfo);


        #region Utility
        /// <summary>
        /// The backup, restore and import calls return enumImportFrom950 rather than bool, so
        /// callers must check the specific result code.
        /// </summary>
        enumImportFrom950 BackupEplexDatabase(CSessionAuthenticationInfo SessionAuthenticationInfo);

        enumImportFrom950 RestoreEplexDatabase(CSessionAuthenticationInfo SessionAuthenticationInfo);

        enumImportFrom950 ImportdataFromRfFile(
                                              CSessionAuthenticationInfo SessionAuthenticationInfo,
                                              string strRfFilePath);

        enumImportFrom950 Restore950database(
                                             CSessionAuthenticationInfo SessionAuthenticationInfo,
                                             string strBackupFilePath);

        enumImportFrom950 Import950HolidayVacation(CSessionAuthenticationInfo SessionAuthenticationInfo);

        enumImportFrom950 Import950Timezones(CSessionAuthenticationInfo SessionAuthenticationInfo);

        enumImportFrom950 Import950KeycardsDefinitions(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /// <summary>
        /// dtLastImport limits which users are imported relative to the previous import.
        /// </summary>
        enumImportFrom950 Import950Users(CSessionAuthenticationInfo SessionAuthenticationInfo,
                                                     DateTime dtLastImport);

        enumImportFrom950 Import950UserAndDoorGroups(
                                            CSessionAuthenticationInfo SessionAuthenticationInfo);

        enumImportFrom950 Import950Doors(CSessionAuthenticationInfo SessionAuthenticationInfo, int iImportType, int iDefaultLockType);

        /// <summary>
        /// nProgressStep and nNumberOfSteps are passed through so the caller can report progress
        /// for this import.
        /// </summary>
        enumImportFrom950 Import950AccessGroups(CSessionAuthenticationInfo SessionAuthenticationInfo, int nProgressStep, int nNumberOfSteps);

        enumImportFrom950 Import950AccessSchedules(
                                               CSessionAuthenticationInfo SessionAuthenticationInfo, int iImportType);

        enumImportFrom950 Import950UserSpecialAccess(CSessionAuthenticationInfo SessionAuthenticationInfo);

        bool Delete950Database(CSessionAuthenticationInfo sessionInfo);

        enumImportFrom950 Import850DbToSQL(CSessionAuthenticationInfo sessionInfo, string strAccessDbFilePath);


        int Get950AccessGroupCount(CSessionAuthenticationInfo SessionAuthenticationInfo);

        /// <summary>
        /// is850 distinguishes an 850 import from a 950 import when the site's import information
        /// is recorded.
        /// </summary>
        bool UpdateSiteImportInfo(CSessionAuthenticationInfo SessionAuthenticationInfo, bool is850);
        #endregion Utility


        #region IMport 2_0
        /// <summary>
        /// Returns the import errors related to LastestImportDate.
        /// </summary>
        DataTable GetSolImportErrors(CSessionAuthenticationInfo SessionAuthenticationInfo, DateTime LastestImportDate);
        #endregion IMport 2_0
    }
}
