Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Class Resource

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.Resource", GetType(Resource).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property AccessDenied() As String
            Get
                Return ResourceManager.GetString("AccessDenied", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AccessGranted() As String
            Get
                Return ResourceManager.GetString("AccessGranted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Accessibility() As String
            Get
                Return ResourceManager.GetString("Accessibility", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AccessibilityDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("AccessibilityDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AccessibilityRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("AccessibilityRelayUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivePeopleOnly() As String
            Get
                Return ResourceManager.GetString("ActivePeopleOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ACU() As String
            Get
                Return ResourceManager.GetString("ACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ACU1() As String
            Get
                Return ResourceManager.GetString("ACU1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddBanks() As String
            Get
                Return ResourceManager.GetString("AddBanks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddCardTemplates() As String
            Get
                Return ResourceManager.GetString("AddCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddCredentials() As String
            Get
                Return ResourceManager.GetString("AddCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddEventSettings() As String
            Get
                Return ResourceManager.GetString("AddEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddHardware() As String
            Get
                Return ResourceManager.GetString("AddHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddMaps() As String
            Get
                Return ResourceManager.GetString("AddMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddOptionalFields() As String
            Get
                Return ResourceManager.GetString("AddOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddPeople() As String
            Get
                Return ResourceManager.GetString("AddPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddPersonPhotos() As String
            Get
                Return ResourceManager.GetString("AddPersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddPriorities() As String
            Get
                Return ResourceManager.GetString("AddPriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddSounds() As String
            Get
                Return ResourceManager.GetString("AddSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddUsers() As String
            Get
                Return ResourceManager.GetString("AddUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddVisits() As String
            Get
                Return ResourceManager.GetString("AddVisits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Agent() As String
            Get
                Return ResourceManager.GetString("Agent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Alarm() As String
            Get
                Return ResourceManager.GetString("Alarm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AlarmWatch() As String
            Get
                Return ResourceManager.GetString("AlarmWatch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AlarmWatchInOutReportAgent() As String
            Get
                Return ResourceManager.GetString("AlarmWatchInOutReportAgent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AlarmWatchReport() As String
            Get
                Return ResourceManager.GetString("AlarmWatchReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property All() As String
            Get
                Return ResourceManager.GetString("All", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllACUStatuses() As String
            Get
                Return ResourceManager.GetString("AllACUStatuses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllDayAccess() As String
            Get
                Return ResourceManager.GetString("AllDayAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllowedLoginAttempts() As String
            Get
                Return ResourceManager.GetString("AllowedLoginAttempts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllTypes() As String
            Get
                Return ResourceManager.GetString("AllTypes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Always() As String
            Get
                Return ResourceManager.GetString("Always", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property And1() As String
            Get
                Return ResourceManager.GetString("And1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AntiPassback() As String
            Get
                Return ResourceManager.GetString("AntiPassback", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AnyCardRange() As String
            Get
                Return ResourceManager.GetString("AnyCardRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationContact() As String
            Get
                Return ResourceManager.GetString("ApplicationContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AppSettings() As String
            Get
                Return ResourceManager.GetString("AppSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Arm() As String
            Get
                Return ResourceManager.GetString("Arm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ArmedStatus() As String
            Get
                Return ResourceManager.GetString("ArmedStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ArmedStatusLastUpdate() As String
            Get
                Return ResourceManager.GetString("ArmedStatusLastUpdate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ArmedStatusLastUpdateBy() As String
            Get
                Return ResourceManager.GetString("ArmedStatusLastUpdateBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ArmedStatusOverridden() As String
            Get
                Return ResourceManager.GetString("ArmedStatusOverridden", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ArmedStatusReason() As String
            Get
                Return ResourceManager.GetString("ArmedStatusReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Arrival() As String
            Get
                Return ResourceManager.GetString("Arrival", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Assigned() As String
            Get
                Return ResourceManager.GetString("Assigned", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedDoor() As String
            Get
                Return ResourceManager.GetString("AssignedDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedOutput() As String
            Get
                Return ResourceManager.GetString("AssignedOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedTimeZone() As String
            Get
                Return ResourceManager.GetString("AssignedTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property at() As String
            Get
                Return ResourceManager.GetString("at", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Attempt() As String
            Get
                Return ResourceManager.GetString("Attempt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuditDoorNotFound() As String
            Get
                Return ResourceManager.GetString("AuditDoorNotFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuroraEventEscalation() As String
            Get
                Return ResourceManager.GetString("AuroraEventEscalation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuthenticationType() As String
            Get
                Return ResourceManager.GetString("AuthenticationType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AutoGeneratePIN() As String
            Get
                Return ResourceManager.GetString("AutoGeneratePIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AutoUpdate() As String
            Get
                Return ResourceManager.GetString("AutoUpdate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuxiliaryOutput() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuxiliaryOutput_s() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutput_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuxiliaryOutputOff() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOff", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AuxiliaryOutputOn() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BackgroundImage() As String
            Get
                Return ResourceManager.GetString("BackgroundImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BackupDatabase() As String
            Get
                Return ResourceManager.GetString("BackupDatabase", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BackupFile() As String
            Get
                Return ResourceManager.GetString("BackupFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BackupFilePath() As String
            Get
                Return ResourceManager.GetString("BackupFilePath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BackupTime() As String
            Get
                Return ResourceManager.GetString("BackupTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bank() As String
            Get
                Return ResourceManager.GetString("Bank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BaudRate() As String
            Get
                Return ResourceManager.GetString("BaudRate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BeginningGroup() As String
            Get
                Return ResourceManager.GetString("BeginningGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BulkClearing() As String
            Get
                Return ResourceManager.GetString("BulkClearing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CabA() As String
            Get
                Return ResourceManager.GetString("CabA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CabB() As String
            Get
                Return ResourceManager.GetString("CabB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Camera() As String
            Get
                Return ResourceManager.GetString("Camera", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanArm() As String
            Get
                Return ResourceManager.GetString("CanArm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanDisarm() As String
            Get
                Return ResourceManager.GetString("CanDisarm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanImport() As String
            Get
                Return ResourceManager.GetString("CanImport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanLockdown() As String
            Get
                Return ResourceManager.GetString("CanLockdown", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanPrint() As String
            Get
                Return ResourceManager.GetString("CanPrint", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanPulse() As String
            Get
                Return ResourceManager.GetString("CanPulse", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanRunReports() As String
            Get
                Return ResourceManager.GetString("CanRunReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanTimed() As String
            Get
                Return ResourceManager.GetString("CanTimed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CanViewCCTV() As String
            Get
                Return ResourceManager.GetString("CanViewCCTV", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Card() As String
            Get
                Return ResourceManager.GetString("Card", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardCountdown() As String
            Get
                Return ResourceManager.GetString("CardCountdown", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardLockoutSkip() As String
            Get
                Return ResourceManager.GetString("CardLockoutSkip", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardNumber() As String
            Get
                Return ResourceManager.GetString("CardNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardTemplate() As String
            Get
                Return ResourceManager.GetString("CardTemplate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CheckWindowsEventViewer() As String
            Get
                Return ResourceManager.GetString("CheckWindowsEventViewer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property City() As String
            Get
                Return ResourceManager.GetString("City", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ClientOutOfDateMessage() As String
            Get
                Return ResourceManager.GetString("ClientOutOfDateMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Command() As String
            Get
                Return ResourceManager.GetString("Command", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommandAction() As String
            Get
                Return ResourceManager.GetString("CommandAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommandAction_s() As String
            Get
                Return ResourceManager.GetString("CommandAction_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Comment() As String
            Get
                Return ResourceManager.GetString("Comment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Comments() As String
            Get
                Return ResourceManager.GetString("Comments", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Comms() As String
            Get
                Return ResourceManager.GetString("Comms", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommsLocation() As String
            Get
                Return ResourceManager.GetString("CommsLocation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommunicationBusDescription() As String
            Get
                Return ResourceManager.GetString("CommunicationBusDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommunicationBusWarning() As String
            Get
                Return ResourceManager.GetString("CommunicationBusWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommunicationServer() As String
            Get
                Return ResourceManager.GetString("CommunicationServer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CompressDatabase() As String
            Get
                Return ResourceManager.GetString("CompressDatabase", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmDeletionOfType() As String
            Get
                Return ResourceManager.GetString("ConfirmDeletionOfType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmDeletionOfTypeAndName() As String
            Get
                Return ResourceManager.GetString("ConfirmDeletionOfTypeAndName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConnectedApplicationsUsers() As String
            Get
                Return ResourceManager.GetString("ConnectedApplicationsUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConnectedApplicationsUsersOver10() As String
            Get
                Return ResourceManager.GetString("ConnectedApplicationsUsersOver10", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConnectionFailed() As String
            Get
                Return ResourceManager.GetString("ConnectionFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConnectionSuccessful() As String
            Get
                Return ResourceManager.GetString("ConnectionSuccessful", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Contact() As String
            Get
                Return ResourceManager.GetString("Contact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ContactName() As String
            Get
                Return ResourceManager.GetString("ContactName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Contents() As String
            Get
                Return ResourceManager.GetString("Contents", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Controller() As String
            Get
                Return ResourceManager.GetString("Controller", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property copyPasteBigTimeBlockError() As String
            Get
                Return ResourceManager.GetString("copyPasteBigTimeBlockError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CorporateID() As String
            Get
                Return ResourceManager.GetString("CorporateID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CouldNotCreateCommsPackage() As String
            Get
                Return ResourceManager.GetString("CouldNotCreateCommsPackage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CouldNotSendEmail() As String
            Get
                Return ResourceManager.GetString("CouldNotSendEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Country() As String
            Get
                Return ResourceManager.GetString("Country", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreateStandardLicense() As String
            Get
                Return ResourceManager.GetString("CreateStandardLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Credential() As String
            Get
                Return ResourceManager.GetString("Credential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Credential_Number() As String
            Get
                Return ResourceManager.GetString("Credential_Number", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialNotValidated() As String
            Get
                Return ResourceManager.GetString("CredentialNotValidated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Credentials() As String
            Get
                Return ResourceManager.GetString("Credentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialsAreNotImported() As String
            Get
                Return ResourceManager.GetString("CredentialsAreNotImported", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialSettingsBySite() As String
            Get
                Return ResourceManager.GetString("CredentialSettingsBySite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialTypeInImportFile() As String
            Get
                Return ResourceManager.GetString("CredentialTypeInImportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomerContact() As String
            Get
                Return ResourceManager.GetString("CustomerContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomIdentifierSetup() As String
            Get
                Return ResourceManager.GetString("CustomIdentifierSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomPersonIdentifierPrompt() As String
            Get
                Return ResourceManager.GetString("CustomPersonIdentifierPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomSiteIdentifierPrompt() As String
            Get
                Return ResourceManager.GetString("CustomSiteIdentifierPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomTransactionName() As String
            Get
                Return ResourceManager.GetString("CustomTransactionName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomUniqueIdentifier() As String
            Get
                Return ResourceManager.GetString("CustomUniqueIdentifier", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomUniqueIdentifierNotEnabled() As String
            Get
                Return ResourceManager.GetString("CustomUniqueIdentifierNotEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DailyCount() As String
            Get
                Return ResourceManager.GetString("DailyCount", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Database() As String
            Get
                Return ResourceManager.GetString("Database", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupCompleted() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupFailed() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupFailed222() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupFailed222", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupIncomplete() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupIncomplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupTampered() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupTampered", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseCompressCompleted() As String
            Get
                Return ResourceManager.GetString("DatabaseCompressCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseCompressError() As String
            Get
                Return ResourceManager.GetString("DatabaseCompressError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseDisconnected() As String
            Get
                Return ResourceManager.GetString("DatabaseDisconnected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseMessageEight() As String
            Get
                Return ResourceManager.GetString("DatabaseMessageEight", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseMessageNineFive() As String
            Get
                Return ResourceManager.GetString("DatabaseMessageNineFive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseNotFoundMessage() As String
            Get
                Return ResourceManager.GetString("DatabaseNotFoundMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseRestoreCompletedMessage() As String
            Get
                Return ResourceManager.GetString("DatabaseRestoreCompletedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseServer() As String
            Get
                Return ResourceManager.GetString("DatabaseServer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseSizeWithParameter() As String
            Get
                Return ResourceManager.GetString("DatabaseSizeWithParameter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseTimeWarning() As String
            Get
                Return ResourceManager.GetString("DatabaseTimeWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseVersionIncorrect() As String
            Get
                Return ResourceManager.GetString("DatabaseVersionIncorrect", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DataRetrievingError() As String
            Get
                Return ResourceManager.GetString("DataRetrievingError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Date1() As String
            Get
                Return ResourceManager.GetString("Date1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatePrompt() As String
            Get
                Return ResourceManager.GetString("DatePrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateRange() As String
            Get
                Return ResourceManager.GetString("DateRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Day() As String
            Get
                Return ResourceManager.GetString("Day", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DBNewerThanClient() As String
            Get
                Return ResourceManager.GetString("DBNewerThanClient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DealerContact() As String
            Get
                Return ResourceManager.GetString("DealerContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultArmedStatus() As String
            Get
                Return ResourceManager.GetString("DefaultArmedStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCustomPersonIdentiferName() As String
            Get
                Return ResourceManager.GetString("DefaultCustomPersonIdentiferName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCustomSiteIdentiferName() As String
            Get
                Return ResourceManager.GetString("DefaultCustomSiteIdentiferName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultTimeZone() As String
            Get
                Return ResourceManager.GetString("DefaultTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteBanks() As String
            Get
                Return ResourceManager.GetString("DeleteBanks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteCardTemplates() As String
            Get
                Return ResourceManager.GetString("DeleteCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteCredentials() As String
            Get
                Return ResourceManager.GetString("DeleteCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteDays() As String
            Get
                Return ResourceManager.GetString("DeleteDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteEventSettings() As String
            Get
                Return ResourceManager.GetString("DeleteEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteHardware() As String
            Get
                Return ResourceManager.GetString("DeleteHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteMaps() As String
            Get
                Return ResourceManager.GetString("DeleteMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteOptionalFields() As String
            Get
                Return ResourceManager.GetString("DeleteOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePeople() As String
            Get
                Return ResourceManager.GetString("DeletePeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePersonPhotos() As String
            Get
                Return ResourceManager.GetString("DeletePersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePriorities() As String
            Get
                Return ResourceManager.GetString("DeletePriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteRegisteredLicense() As String
            Get
                Return ResourceManager.GetString("DeleteRegisteredLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteSounds() As String
            Get
                Return ResourceManager.GetString("DeleteSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteStandardLicense() As String
            Get
                Return ResourceManager.GetString("DeleteStandardLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteUsers() As String
            Get
                Return ResourceManager.GetString("DeleteUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Departure() As String
            Get
                Return ResourceManager.GetString("Departure", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Details() As String
            Get
                Return ResourceManager.GetString("Details", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Device() As String
            Get
                Return ResourceManager.GetString("Device", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceStatusImage() As String
            Get
                Return ResourceManager.GetString("DeviceStatusImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceTransaction() As String
            Get
                Return ResourceManager.GetString("DeviceTransaction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceType() As String
            Get
                Return ResourceManager.GetString("DeviceType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Direction() As String
            Get
                Return ResourceManager.GetString("Direction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisabledReason() As String
            Get
                Return ResourceManager.GetString("DisabledReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Disarm() As String
            Get
                Return ResourceManager.GetString("Disarm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Door() As String
            Get
                Return ResourceManager.GetString("Door", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Door_s() As String
            Get
                Return ResourceManager.GetString("Door_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroupAccess() As String
            Get
                Return ResourceManager.GetString("DoorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroupAccessLevel() As String
            Get
                Return ResourceManager.GetString("DoorGroupAccessLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroupAccessLevel_s() As String
            Get
                Return ResourceManager.GetString("DoorGroupAccessLevel_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorHeldOpenOutput() As String
            Get
                Return ResourceManager.GetString("DoorHeldOpenOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("DoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoYouWishToContinue() As String
            Get
                Return ResourceManager.GetString("DoYouWishToContinue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DualCustody() As String
            Get
                Return ResourceManager.GetString("DualCustody", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DualCustodyTimeZone() As String
            Get
                Return ResourceManager.GetString("DualCustodyTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DuringTimeZone() As String
            Get
                Return ResourceManager.GetString("DuringTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECU() As String
            Get
                Return ResourceManager.GetString("ECU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("EditAuxiliaryOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCameras() As String
            Get
                Return ResourceManager.GetString("EditCameras", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCardTemplates() As String
            Get
                Return ResourceManager.GetString("EditCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCredentials() As String
            Get
                Return ResourceManager.GetString("EditCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditDoors() As String
            Get
                Return ResourceManager.GetString("EditDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditEventSettings() As String
            Get
                Return ResourceManager.GetString("EditEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditFloors() As String
            Get
                Return ResourceManager.GetString("EditFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditGlobalIOs() As String
            Get
                Return ResourceManager.GetString("EditGlobalIOs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditHardware() As String
            Get
                Return ResourceManager.GetString("EditHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditInputs() As String
            Get
                Return ResourceManager.GetString("EditInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIntrusionUsers() As String
            Get
                Return ResourceManager.GetString("EditIntrusionUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIOCBs() As String
            Get
                Return ResourceManager.GetString("EditIOCBs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditMaps() As String
            Get
                Return ResourceManager.GetString("EditMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditOptionalFields() As String
            Get
                Return ResourceManager.GetString("EditOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditOptionalFieldValues() As String
            Get
                Return ResourceManager.GetString("EditOptionalFieldValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPartitions() As String
            Get
                Return ResourceManager.GetString("EditPartitions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPeople() As String
            Get
                Return ResourceManager.GetString("EditPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPersonPhotos() As String
            Get
                Return ResourceManager.GetString("EditPersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPriorities() As String
            Get
                Return ResourceManager.GetString("EditPriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditSiteInformation() As String
            Get
                Return ResourceManager.GetString("EditSiteInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditSounds() As String
            Get
                Return ResourceManager.GetString("EditSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditUsers() As String
            Get
                Return ResourceManager.GetString("EditUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditVisits() As String
            Get
                Return ResourceManager.GetString("EditVisits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditZones() As String
            Get
                Return ResourceManager.GetString("EditZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorBank() As String
            Get
                Return ResourceManager.GetString("ElevatorBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorGroupAccess() As String
            Get
                Return ResourceManager.GetString("ElevatorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorGroupAccessLevel() As String
            Get
                Return ResourceManager.GetString("ElevatorGroupAccessLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorGroupAccessLevel_s() As String
            Get
                Return ResourceManager.GetString("ElevatorGroupAccessLevel_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailAction() As String
            Get
                Return ResourceManager.GetString("EmailAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailAction_s() As String
            Get
                Return ResourceManager.GetString("EmailAction_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailAddress() As String
            Get
                Return ResourceManager.GetString("EmailAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Emails() As String
            Get
                Return ResourceManager.GetString("Emails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailSent() As String
            Get
                Return ResourceManager.GetString("EmailSent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmergencyContact() As String
            Get
                Return ResourceManager.GetString("EmergencyContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Employee() As String
            Get
                Return ResourceManager.GetString("Employee", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableSSL() As String
            Get
                Return ResourceManager.GetString("EnableSSL", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EncryptionKey() As String
            Get
                Return ResourceManager.GetString("EncryptionKey", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EndingGroup() As String
            Get
                Return ResourceManager.GetString("EndingGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnforceComplexPasswordsQuestion() As String
            Get
                Return ResourceManager.GetString("EnforceComplexPasswordsQuestion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterpriseLockoutLicenseUsageInformation() As String
            Get
                Return ResourceManager.GetString("EnterpriseLockoutLicenseUsageInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoor() As String
            Get
                Return ResourceManager.GetString("EPlexDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroup() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroupSchedule() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroupSchedule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroupSchedule_s() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroupSchedule_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexGroupAccessLevel() As String
            Get
                Return ResourceManager.GetString("EPlexGroupAccessLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexGroupAccessLevel_s() As String
            Get
                Return ResourceManager.GetString("EPlexGroupAccessLevel_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexStatusNoGateWay() As String
            Get
                Return ResourceManager.GetString("EPlexStatusNoGateWay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredDeleting() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredDeleting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredDuringDatabaseCompression() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredDuringDatabaseCompression", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredPurgingAllDeleted() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredPurgingAllDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredPurgingAllPendingPackages() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredPurgingAllPendingPackages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredPurgingAllSystemLogs() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredPurgingAllSystemLogs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredPurgingAllTransactions() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredPurgingAllTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredPurgingTransactions() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredPurgingTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEncounteredSaving() As String
            Get
                Return ResourceManager.GetString("ErrorEncounteredSaving", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorInLine() As String
            Get
                Return ResourceManager.GetString("ErrorInLine", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Escalation() As String
            Get
                Return ResourceManager.GetString("Escalation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Escalation_s() As String
            Get
                Return ResourceManager.GetString("Escalation_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Event1() As String
            Get
                Return ResourceManager.GetString("Event1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventDate() As String
            Get
                Return ResourceManager.GetString("EventDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettings() As String
            Get
                Return ResourceManager.GetString("EventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedEntryRelay() As String
            Get
                Return ResourceManager.GetString("ExtendedEntryRelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Extension() As String
            Get
                Return ResourceManager.GetString("Extension", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Failed() As String
            Get
                Return ResourceManager.GetString("Failed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedLoginAttemptsExceeded() As String
            Get
                Return ResourceManager.GetString("FailedLoginAttemptsExceeded", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToDecryptAuditFile() As String
            Get
                Return ResourceManager.GetString("FailedToDecryptAuditFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailoverCommsIPAddress() As String
            Get
                Return ResourceManager.GetString("FailoverCommsIPAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FaxNumber() As String
            Get
                Return ResourceManager.GetString("FaxNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FieldValue() As String
            Get
                Return ResourceManager.GetString("FieldValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FileAlreadyExistOverwriteIt() As String
            Get
                Return ResourceManager.GetString("FileAlreadyExistOverwriteIt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Finished() As String
            Get
                Return ResourceManager.GetString("Finished", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FireTrouble() As String
            Get
                Return ResourceManager.GetString("FireTrouble", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirmwareVersion() As String
            Get
                Return ResourceManager.GetString("FirmwareVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property First() As String
            Get
                Return ResourceManager.GetString("First", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Floor() As String
            Get
                Return ResourceManager.GetString("Floor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Floor_s() As String
            Get
                Return ResourceManager.GetString("Floor_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorSelectionTime() As String
            Get
                Return ResourceManager.GetString("FloorSelectionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ForcedEntryOutput() As String
            Get
                Return ResourceManager.GetString("ForcedEntryOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Fourth() As String
            Get
                Return ResourceManager.GetString("Fourth", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FullBackup() As String
            Get
                Return ResourceManager.GetString("FullBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Gateway() As String
            Get
                Return ResourceManager.GetString("Gateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GivenName() As String
            Get
                Return ResourceManager.GetString("GivenName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIODoorAlarmTripped() As String
            Get
                Return ResourceManager.GetString("GlobalIODoorAlarmTripped", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIODoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("GlobalIODoorHeldOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Group() As String
            Get
                Return ResourceManager.GetString("Group", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("GroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupRange() As String
            Get
                Return ResourceManager.GetString("GroupRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HandledBy() As String
            Get
                Return ResourceManager.GetString("HandledBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HandledDate() As String
            Get
                Return ResourceManager.GetString("HandledDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HandledStatus() As String
            Get
                Return ResourceManager.GetString("HandledStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareType() As String
            Get
                Return ResourceManager.GetString("HardwareType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HealthProblemCommsService() As String
            Get
                Return ResourceManager.GetString("HealthProblemCommsService", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Height() As String
            Get
                Return ResourceManager.GetString("Height", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holiday() As String
            Get
                Return ResourceManager.GetString("Holiday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayDate() As String
            Get
                Return ResourceManager.GetString("HolidayDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayType() As String
            Get
                Return ResourceManager.GetString("HolidayType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Host() As String
            Get
                Return ResourceManager.GetString("Host", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Hour() As String
            Get
                Return ResourceManager.GetString("Hour", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ICU() As String
            Get
                Return ResourceManager.GetString("ICU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ICUMustDisarmToSave() As String
            Get
                Return ResourceManager.GetString("ICUMustDisarmToSave", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityType() As String
            Get
                Return ResourceManager.GetString("IdentityType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Image() As String
            Get
                Return ResourceManager.GetString("Image", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportErrorLine() As String
            Get
                Return ResourceManager.GetString("ImportErrorLine", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportingPeopleFromFile() As String
            Get
                Return ResourceManager.GetString("ImportingPeopleFromFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportSites() As String
            Get
                Return ResourceManager.GetString("ImportSites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property In1() As String
            Get
                Return ResourceManager.GetString("In1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactivePanels() As String
            Get
                Return ResourceManager.GetString("InactivePanels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllCredentials() As String
            Get
                Return ResourceManager.GetString("IncludeAllCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllPeople() As String
            Get
                Return ResourceManager.GetString("IncludeAllPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeGraph() As String
            Get
                Return ResourceManager.GetString("IncludeGraph", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeOptionalFields() As String
            Get
                Return ResourceManager.GetString("IncludeOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeReportSettings() As String
            Get
                Return ResourceManager.GetString("IncludeReportSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Input() As String
            Get
                Return ResourceManager.GetString("Input", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Input_s() As String
            Get
                Return ResourceManager.GetString("Input_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputOperator() As String
            Get
                Return ResourceManager.GetString("InputOperator", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Instruction() As String
            Get
                Return ResourceManager.GetString("Instruction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionArea() As String
            Get
                Return ResourceManager.GetString("IntrusionArea", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionDelay() As String
            Get
                Return ResourceManager.GetString("IntrusionDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionPartition() As String
            Get
                Return ResourceManager.GetString("IntrusionPartition", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionUser() As String
            Get
                Return ResourceManager.GetString("IntrusionUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionZone() As String
            Get
                Return ResourceManager.GetString("IntrusionZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidCredentialOutput() As String
            Get
                Return ResourceManager.GetString("InvalidCredentialOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCB() As String
            Get
                Return ResourceManager.GetString("IOCB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCB_s() As String
            Get
                Return ResourceManager.GetString("IOCB_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCBCard() As String
            Get
                Return ResourceManager.GetString("IOCBCard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCBInput() As String
            Get
                Return ResourceManager.GetString("IOCBInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCBOutput() As String
            Get
                Return ResourceManager.GetString("IOCBOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCBRule() As String
            Get
                Return ResourceManager.GetString("IOCBRule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IORule() As String
            Get
                Return ResourceManager.GetString("IORule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IP() As String
            Get
                Return ResourceManager.GetString("IP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsActive() As String
            Get
                Return ResourceManager.GetString("IsActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsMaster() As String
            Get
                Return ResourceManager.GetString("IsMaster", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsReferenced() As String
            Get
                Return ResourceManager.GetString("IsReferenced", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsRequired() As String
            Get
                Return ResourceManager.GetString("IsRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsTemporary() As String
            Get
                Return ResourceManager.GetString("IsTemporary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsVisitor() As String
            Get
                Return ResourceManager.GetString("IsVisitor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsWebEnabled() As String
            Get
                Return ResourceManager.GetString("IsWebEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property KeypadDuressOutput() As String
            Get
                Return ResourceManager.GetString("KeypadDuressOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValvivioAuroraTestEmail() As String
            Get
                Return ResourceManager.GetString("ValvivioAuroraTestEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValvivioIdentity() As String
            Get
                Return ResourceManager.GetString("ValvivioIdentity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValvivioImage() As String
            Get
                Return ResourceManager.GetString("ValvivioImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValvivioPrincipal() As String
            Get
                Return ResourceManager.GetString("ValvivioPrincipal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Last() As String
            Get
                Return ResourceManager.GetString("Last", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LastBackup() As String
            Get
                Return ResourceManager.GetString("LastBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LastUpdate() As String
            Get
                Return ResourceManager.GetString("LastUpdate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LastUpdateBy() As String
            Get
                Return ResourceManager.GetString("LastUpdateBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property License() As String
            Get
                Return ResourceManager.GetString("License", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LicenseBody() As String
            Get
                Return ResourceManager.GetString("LicenseBody", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LicenseList() As String
            Get
                Return ResourceManager.GetString("LicenseList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LicenseValue() As String
            Get
                Return ResourceManager.GetString("LicenseValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LimitedUses() As String
            Get
                Return ResourceManager.GetString("LimitedUses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LineIsNotValid() As String
            Get
                Return ResourceManager.GetString("LineIsNotValid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ListenPort() As String
            Get
                Return ResourceManager.GetString("ListenPort", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalServerWarning() As String
            Get
                Return ResourceManager.GetString("LocalServerWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Location() As String
            Get
                Return ResourceManager.GetString("Location", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LockdownLED() As String
            Get
                Return ResourceManager.GetString("LockdownLED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LockModelNotFound() As String
            Get
                Return ResourceManager.GetString("LockModelNotFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocksWithLowBatteries() As String
            Get
                Return ResourceManager.GetString("LocksWithLowBatteries", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LoggingFilter() As String
            Get
                Return ResourceManager.GetString("LoggingFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LoggingFilter_s() As String
            Get
                Return ResourceManager.GetString("LoggingFilter_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LoggingLevel() As String
            Get
                Return ResourceManager.GetString("LoggingLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LoggingReason() As String
            Get
                Return ResourceManager.GetString("LoggingReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LoggingSettings() As String
            Get
                Return ResourceManager.GetString("LoggingSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ManualDatabaseBackup() As String
            Get
                Return ResourceManager.GetString("ManualDatabaseBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Map() As String
            Get
                Return ResourceManager.GetString("Map", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MapAction() As String
            Get
                Return ResourceManager.GetString("MapAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MapAction_s() As String
            Get
                Return ResourceManager.GetString("MapAction_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterHoliday() As String
            Get
                Return ResourceManager.GetString("MasterHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterPanel() As String
            Get
                Return ResourceManager.GetString("MasterPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterRange() As String
            Get
                Return ResourceManager.GetString("MasterRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterUser() As String
            Get
                Return ResourceManager.GetString("MasterUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageSentAt() As String
            Get
                Return ResourceManager.GetString("MessageSentAt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MiddleName() As String
            Get
                Return ResourceManager.GetString("MiddleName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MiddleNameEnabled() As String
            Get
                Return ResourceManager.GetString("MiddleNameEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property minutes() As String
            Get
                Return ResourceManager.GetString("minutes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Missing() As String
            Get
                Return ResourceManager.GetString("Missing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Mode() As String
            Get
                Return ResourceManager.GetString("Mode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Month() As String
            Get
                Return ResourceManager.GetString("Month", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NewTransactions() As String
            Get
                Return ResourceManager.GetString("NewTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NewTransactions1000() As String
            Get
                Return ResourceManager.GetString("NewTransactions1000", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAccess() As String
            Get
                Return ResourceManager.GetString("NoAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoBackupExists() As String
            Get
                Return ResourceManager.GetString("NoBackupExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermission() As String
            Get
                Return ResourceManager.GetString("NoPermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToRun() As String
            Get
                Return ResourceManager.GetString("NoPermissionToRun", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoRecordsFound() As String
            Get
                Return ResourceManager.GetString("NoRecordsFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Normal() As String
            Get
                Return ResourceManager.GetString("Normal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSpecificPermission() As String
            Get
                Return ResourceManager.GetString("NoSpecificPermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSystemLogEntriesFoundWithSearchCriteria() As String
            Get
                Return ResourceManager.GetString("NoSystemLogEntriesFoundWithSearchCriteria", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotSelected() As String
            Get
                Return ResourceManager.GetString("NotSelected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotSelectedReader() As String
            Get
                Return ResourceManager.GetString("NotSelectedReader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotUsed() As String
            Get
                Return ResourceManager.GetString("NotUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotUsedReader() As String
            Get
                Return ResourceManager.GetString("NotUsedReader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Number() As String
            Get
                Return ResourceManager.GetString("Number", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NumberOfOccurances() As String
            Get
                Return ResourceManager.GetString("NumberOfOccurances", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property of1() As String
            Get
                Return ResourceManager.GetString("of1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Off() As String
            Get
                Return ResourceManager.GetString("Off", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffMode() As String
            Get
                Return ResourceManager.GetString("OffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffName() As String
            Get
                Return ResourceManager.GetString("OffName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property On1() As String
            Get
                Return ResourceManager.GetString("On1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Only1DatabaseBackup() As String
            Get
                Return ResourceManager.GetString("Only1DatabaseBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnMode() As String
            Get
                Return ResourceManager.GetString("OnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OperationMode() As String
            Get
                Return ResourceManager.GetString("OperationMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalField() As String
            Get
                Return ResourceManager.GetString("OptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OtherFilters() As String
            Get
                Return ResourceManager.GetString("OtherFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Output() As String
            Get
                Return ResourceManager.GetString("Output", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputPanel() As String
            Get
                Return ResourceManager.GetString("OutputPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Panel() As String
            Get
                Return ResourceManager.GetString("Panel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelACTrouble() As String
            Get
                Return ResourceManager.GetString("PanelACTrouble", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelBatteryTrouble() As String
            Get
                Return ResourceManager.GetString("PanelBatteryTrouble", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelCommunication() As String
            Get
                Return ResourceManager.GetString("PanelCommunication", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelOrBank() As String
            Get
                Return ResourceManager.GetString("PanelOrBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelTimeUTC() As String
            Get
                Return ResourceManager.GetString("PanelTimeUTC", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelType() As String
            Get
                Return ResourceManager.GetString("PanelType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PartialCredential() As String
            Get
                Return ResourceManager.GetString("PartialCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Passed() As String
            Get
                Return ResourceManager.GetString("Passed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleInOutReport() As String
            Get
                Return ResourceManager.GetString("PeopleInOutReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleNotUsedReaders() As String
            Get
                Return ResourceManager.GetString("PeopleNotUsedReaders", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Person() As String
            Get
                Return ResourceManager.GetString("Person", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonContacted() As String
            Get
                Return ResourceManager.GetString("PersonContacted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonDeletedMessage() As String
            Get
                Return ResourceManager.GetString("PersonDeletedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonName() As String
            Get
                Return ResourceManager.GetString("PersonName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonOptionalField() As String
            Get
                Return ResourceManager.GetString("PersonOptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSettingsBySite() As String
            Get
                Return ResourceManager.GetString("PersonSettingsBySite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonType() As String
            Get
                Return ResourceManager.GetString("PersonType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonTypeInImportFile() As String
            Get
                Return ResourceManager.GetString("PersonTypeInImportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhoneNumber() As String
            Get
                Return ResourceManager.GetString("PhoneNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Photo() As String
            Get
                Return ResourceManager.GetString("Photo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoName() As String
            Get
                Return ResourceManager.GetString("PhotoName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoSizesError() As String
            Get
                Return ResourceManager.GetString("PhotoSizesError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhysicalFloorNumber() As String
            Get
                Return ResourceManager.GetString("PhysicalFloorNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PIN() As String
            Get
                Return ResourceManager.GetString("PIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PINNumber() As String
            Get
                Return ResourceManager.GetString("PINNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseCheckBulkDeleteLogFile() As String
            Get
                Return ResourceManager.GetString("PleaseCheckBulkDeleteLogFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseCheckLogFile() As String
            Get
                Return ResourceManager.GetString("PleaseCheckLogFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseCheckMaximumNumberOfSystemLogs() As String
            Get
                Return ResourceManager.GetString("PleaseCheckMaximumNumberOfSystemLogs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseFindAttached() As String
            Get
                Return ResourceManager.GetString("PleaseFindAttached", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseProvideDate() As String
            Get
                Return ResourceManager.GetString("PleaseProvideDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectAction() As String
            Get
                Return ResourceManager.GetString("PleaseSelectAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectCredential() As String
            Get
                Return ResourceManager.GetString("PleaseSelectCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectDayForScheduledTask() As String
            Get
                Return ResourceManager.GetString("PleaseSelectDayForScheduledTask", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectDoor() As String
            Get
                Return ResourceManager.GetString("PleaseSelectDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectGroup() As String
            Get
                Return ResourceManager.GetString("PleaseSelectGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectHoliday() As String
            Get
                Return ResourceManager.GetString("PleaseSelectHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectOptionalField() As String
            Get
                Return ResourceManager.GetString("PleaseSelectOptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectPeople() As String
            Get
                Return ResourceManager.GetString("PleaseSelectPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectPerson() As String
            Get
                Return ResourceManager.GetString("PleaseSelectPerson", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReader() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReaders() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReaders", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReport() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReportDates() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReportDates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReportPeriod() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReportPeriod", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectSite() As String
            Get
                Return ResourceManager.GetString("PleaseSelectSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectTimeZone() As String
            Get
                Return ResourceManager.GetString("PleaseSelectTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectType() As String
            Get
                Return ResourceManager.GetString("PleaseSelectType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectUser() As String
            Get
                Return ResourceManager.GetString("PleaseSelectUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectWorkstation() As String
            Get
                Return ResourceManager.GetString("PleaseSelectWorkstation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Port() As String
            Get
                Return ResourceManager.GetString("Port", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PostalCode() As String
            Get
                Return ResourceManager.GetString("PostalCode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PowerFailureDelay() As String
            Get
                Return ResourceManager.GetString("PowerFailureDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PowerFailureOutput() As String
            Get
                Return ResourceManager.GetString("PowerFailureOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Present3() As String
            Get
                Return ResourceManager.GetString("Present3", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Present3TimeZones_s() As String
            Get
                Return ResourceManager.GetString("Present3TimeZones_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrimaryInput() As String
            Get
                Return ResourceManager.GetString("PrimaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrincipalDeletedMessage() As String
            Get
                Return ResourceManager.GetString("PrincipalDeletedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Priority() As String
            Get
                Return ResourceManager.GetString("Priority", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Province() As String
            Get
                Return ResourceManager.GetString("Province", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeDeletedCompleted() As String
            Get
                Return ResourceManager.GetString("PurgeDeletedCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeDeletedFailed() As String
            Get
                Return ResourceManager.GetString("PurgeDeletedFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeEventsDays() As String
            Get
                Return ResourceManager.GetString("PurgeEventsDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeLogsDays() As String
            Get
                Return ResourceManager.GetString("PurgeLogsDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgePendingPackagesCompleted() As String
            Get
                Return ResourceManager.GetString("PurgePendingPackagesCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgePendingPackagesFailed() As String
            Get
                Return ResourceManager.GetString("PurgePendingPackagesFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeSystemLogCompleted() As String
            Get
                Return ResourceManager.GetString("PurgeSystemLogCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeSystemLogFailed() As String
            Get
                Return ResourceManager.GetString("PurgeSystemLogFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeTransactionCompleted() As String
            Get
                Return ResourceManager.GetString("PurgeTransactionCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeTransactionFailed() As String
            Get
                Return ResourceManager.GetString("PurgeTransactionFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PurgeVisitsDays() As String
            Get
                Return ResourceManager.GetString("PurgeVisitsDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxCameras() As String
            Get
                Return ResourceManager.GetString("ReachedMaxCameras", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Reader() As String
            Get
                Return ResourceManager.GetString("Reader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Reader_s() As String
            Get
                Return ResourceManager.GetString("Reader_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReaderAccessReport() As String
            Get
                Return ResourceManager.GetString("ReaderAccessReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReaderJumpers() As String
            Get
                Return ResourceManager.GetString("ReaderJumpers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReaderLED() As String
            Get
                Return ResourceManager.GetString("ReaderLED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Reason() As String
            Get
                Return ResourceManager.GetString("Reason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceDay() As String
            Get
                Return ResourceManager.GetString("RecurrenceDay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceMode() As String
            Get
                Return ResourceManager.GetString("RecurrenceMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceMonth() As String
            Get
                Return ResourceManager.GetString("RecurrenceMonth", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceWeek() As String
            Get
                Return ResourceManager.GetString("RecurrenceWeek", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotoSizeCompleted() As String
            Get
                Return ResourceManager.GetString("ReducePhotoSizeCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotoSizeCompletedWithQuestion() As String
            Get
                Return ResourceManager.GetString("ReducePhotoSizeCompletedWithQuestion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotoSizeFailed() As String
            Get
                Return ResourceManager.GetString("ReducePhotoSizeFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotoSizeInstructions() As String
            Get
                Return ResourceManager.GetString("ReducePhotoSizeInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotosOverSize() As String
            Get
                Return ResourceManager.GetString("ReducePhotosOverSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReducePhotosToSize() As String
            Get
                Return ResourceManager.GetString("ReducePhotosToSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RefreshTime() As String
            Get
                Return ResourceManager.GetString("RefreshTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RegionalTimeZone() As String
            Get
                Return ResourceManager.GetString("RegionalTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("RelayUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RemoveDeletedInstructions() As String
            Get
                Return ResourceManager.GetString("RemoveDeletedInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RemoveSystemLogsInstructions() As String
            Get
                Return ResourceManager.GetString("RemoveSystemLogsInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RemoveTransactionsInstructions() As String
            Get
                Return ResourceManager.GetString("RemoveTransactionsInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReplyTo() As String
            Get
                Return ResourceManager.GetString("ReplyTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Report() As String
            Get
                Return ResourceManager.GetString("Report", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportDetails() As String
            Get
                Return ResourceManager.GetString("ReportDetails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportFilters() As String
            Get
                Return ResourceManager.GetString("ReportFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportFormat() As String
            Get
                Return ResourceManager.GetString("ReportFormat", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportGroups() As String
            Get
                Return ResourceManager.GetString("ReportGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportName() As String
            Get
                Return ResourceManager.GetString("ReportName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportOptionalFieldsNotShown() As String
            Get
                Return ResourceManager.GetString("ReportOptionalFieldsNotShown", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportSettings() As String
            Get
                Return ResourceManager.GetString("ReportSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReportType() As String
            Get
                Return ResourceManager.GetString("ReportType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResizeDynamicContentToFit() As String
            Get
                Return ResourceManager.GetString("ResizeDynamicContentToFit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResponseInstructions() As String
            Get
                Return ResourceManager.GetString("ResponseInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RestoreBackup() As String
            Get
                Return ResourceManager.GetString("RestoreBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RestoreCloseConnectionsMessage() As String
            Get
                Return ResourceManager.GetString("RestoreCloseConnectionsMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReverseNetworkLicenseUsageInformation() As String
            Get
                Return ResourceManager.GetString("ReverseNetworkLicenseUsageInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RevertToSchedule() As String
            Get
                Return ResourceManager.GetString("RevertToSchedule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RunAuroraAsAdministrator() As String
            Get
                Return ResourceManager.GetString("RunAuroraAsAdministrator", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RunOn() As String
            Get
                Return ResourceManager.GetString("RunOn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Saturday() As String
            Get
                Return ResourceManager.GetString("Saturday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Schedule() As String
            Get
                Return ResourceManager.GetString("Schedule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduleDay() As String
            Get
                Return ResourceManager.GetString("ScheduleDay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduledBackupAgent() As String
            Get
                Return ResourceManager.GetString("ScheduledBackupAgent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduledBackupHasRun() As String
            Get
                Return ResourceManager.GetString("ScheduledBackupHasRun", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduledDatabaseBackup() As String
            Get
                Return ResourceManager.GetString("ScheduledDatabaseBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduledTask() As String
            Get
                Return ResourceManager.GetString("ScheduledTask", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduledTransactionReportAgent() As String
            Get
                Return ResourceManager.GetString("ScheduledTransactionReportAgent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SearchingForUserName() As String
            Get
                Return ResourceManager.GetString("SearchingForUserName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SecondaryInput() As String
            Get
                Return ResourceManager.GetString("SecondaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SecurityLevel() As String
            Get
                Return ResourceManager.GetString("SecurityLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SecurityLevelsEnabled() As String
            Get
                Return ResourceManager.GetString("SecurityLevelsEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectDatabaseRestoreFile() As String
            Get
                Return ResourceManager.GetString("SelectDatabaseRestoreFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Selected() As String
            Get
                Return ResourceManager.GetString("Selected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedAccessControlUnits() As String
            Get
                Return ResourceManager.GetString("SelectedAccessControlUnits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("SelectedAuxiliaryOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedCredentials() As String
            Get
                Return ResourceManager.GetString("SelectedCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedDoors() As String
            Get
                Return ResourceManager.GetString("SelectedDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedFloors() As String
            Get
                Return ResourceManager.GetString("SelectedFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedInputs() As String
            Get
                Return ResourceManager.GetString("SelectedInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIntrusionAreas() As String
            Get
                Return ResourceManager.GetString("SelectedIntrusionAreas", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIntrusionPartitions() As String
            Get
                Return ResourceManager.GetString("SelectedIntrusionPartitions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIntrusionZones() As String
            Get
                Return ResourceManager.GetString("SelectedIntrusionZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIOCBInputs() As String
            Get
                Return ResourceManager.GetString("SelectedIOCBInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIOCBOutputs() As String
            Get
                Return ResourceManager.GetString("SelectedIOCBOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedIOCBs() As String
            Get
                Return ResourceManager.GetString("SelectedIOCBs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedPeople() As String
            Get
                Return ResourceManager.GetString("SelectedPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedReaders() As String
            Get
                Return ResourceManager.GetString("SelectedReaders", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedSchedules() As String
            Get
                Return ResourceManager.GetString("SelectedSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedTimeOnly() As String
            Get
                Return ResourceManager.GetString("SelectedTimeOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectedTransactionTypes() As String
            Get
                Return ResourceManager.GetString("SelectedTransactionTypes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendPicture() As String
            Get
                Return ResourceManager.GetString("SendPicture", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SerialNumber() As String
            Get
                Return ResourceManager.GetString("SerialNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Setting() As String
            Get
                Return ResourceManager.GetString("Setting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShuntOnly() As String
            Get
                Return ResourceManager.GetString("ShuntOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Site() As String
            Get
                Return ResourceManager.GetString("Site", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SiteDeletedMessage() As String
            Get
                Return ResourceManager.GetString("SiteDeletedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SiteHoliday() As String
            Get
                Return ResourceManager.GetString("SiteHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Sites() As String
            Get
                Return ResourceManager.GetString("Sites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SMTP() As String
            Get
                Return ResourceManager.GetString("SMTP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Sound() As String
            Get
                Return ResourceManager.GetString("Sound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SupervisionMode() As String
            Get
                Return ResourceManager.GetString("SupervisionMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SupervisorRange() As String
            Get
                Return ResourceManager.GetString("SupervisorRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Surname() As String
            Get
                Return ResourceManager.GetString("Surname", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemLog() As String
            Get
                Return ResourceManager.GetString("SystemLog", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemTrouble() As String
            Get
                Return ResourceManager.GetString("SystemTrouble", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TableSizeMessage() As String
            Get
                Return ResourceManager.GetString("TableSizeMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TamperOutput() As String
            Get
                Return ResourceManager.GetString("TamperOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TargetCommsIPAddress() As String
            Get
                Return ResourceManager.GetString("TargetCommsIPAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TelephoneSelectionTime() As String
            Get
                Return ResourceManager.GetString("TelephoneSelectionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TemporaryGroup() As String
            Get
                Return ResourceManager.GetString("TemporaryGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TextColor() As String
            Get
                Return ResourceManager.GetString("TextColor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Third() As String
            Get
                Return ResourceManager.GetString("Third", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ThresholdEnd() As String
            Get
                Return ResourceManager.GetString("ThresholdEnd", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ThresholdLimitedNumber() As String
            Get
                Return ResourceManager.GetString("ThresholdLimitedNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ThresholdStart() As String
            Get
                Return ResourceManager.GetString("ThresholdStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimedMinutes() As String
            Get
                Return ResourceManager.GetString("TimedMinutes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Timeout() As String
            Get
                Return ResourceManager.GetString("Timeout", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Timer() As String
            Get
                Return ResourceManager.GetString("Timer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZone() As String
            Get
                Return ResourceManager.GetString("TimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZoneAssignment() As String
            Get
                Return ResourceManager.GetString("TimeZoneAssignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZoneOffMode() As String
            Get
                Return ResourceManager.GetString("TimeZoneOffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZoneOnMode() As String
            Get
                Return ResourceManager.GetString("TimeZoneOnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZoneSettingsBySite() As String
            Get
                Return ResourceManager.GetString("TimeZoneSettingsBySite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property To1() As String
            Get
                Return ResourceManager.GetString("To1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Toggle() As String
            Get
                Return ResourceManager.GetString("Toggle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ToggleTimeZones() As String
            Get
                Return ResourceManager.GetString("ToggleTimeZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ToSize() As String
            Get
                Return ResourceManager.GetString("ToSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TotalPeopleByHourReport() As String
            Get
                Return ResourceManager.GetString("TotalPeopleByHourReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Totals() As String
            Get
                Return ResourceManager.GetString("Totals", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TotalTime() As String
            Get
                Return ResourceManager.GetString("TotalTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TotalTimehhmm() As String
            Get
                Return ResourceManager.GetString("TotalTimehhmm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Transaction() As String
            Get
                Return ResourceManager.GetString("Transaction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TransactionHistory() As String
            Get
                Return ResourceManager.GetString("TransactionHistory", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TransactionReport() As String
            Get
                Return ResourceManager.GetString("TransactionReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Transactions() As String
            Get
                Return ResourceManager.GetString("Transactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TransactionSettings() As String
            Get
                Return ResourceManager.GetString("TransactionSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TransactionType() As String
            Get
                Return ResourceManager.GetString("TransactionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TroubleStatus() As String
            Get
                Return ResourceManager.GetString("TroubleStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Tuesday() As String
            Get
                Return ResourceManager.GetString("Tuesday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Unit() As String
            Get
                Return ResourceManager.GetString("Unit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Unknown() As String
            Get
                Return ResourceManager.GetString("Unknown", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UseNonDefaultCredentials() As String
            Get
                Return ResourceManager.GetString("UseNonDefaultCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property User() As String
            Get
                Return ResourceManager.GetString("User", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserDescription() As String
            Get
                Return ResourceManager.GetString("UserDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserName() As String
            Get
                Return ResourceManager.GetString("UserName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Valid() As String
            Get
                Return ResourceManager.GetString("Valid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValidFrom() As String
            Get
                Return ResourceManager.GetString("ValidFrom", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValidTo() As String
            Get
                Return ResourceManager.GetString("ValidTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Value() As String
            Get
                Return ResourceManager.GetString("Value", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValueType() As String
            Get
                Return ResourceManager.GetString("ValueType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VideoAction() As String
            Get
                Return ResourceManager.GetString("VideoAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VideoAction_s() As String
            Get
                Return ResourceManager.GetString("VideoAction_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VideoDevice() As String
            Get
                Return ResourceManager.GetString("VideoDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("ViewAuxiliaryOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewCameras() As String
            Get
                Return ResourceManager.GetString("ViewCameras", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewCredentials() As String
            Get
                Return ResourceManager.GetString("ViewCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewDoors() As String
            Get
                Return ResourceManager.GetString("ViewDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewDoorStatus() As String
            Get
                Return ResourceManager.GetString("ViewDoorStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewEventSettings() As String
            Get
                Return ResourceManager.GetString("ViewEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewFilter() As String
            Get
                Return ResourceManager.GetString("ViewFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewFilter_s() As String
            Get
                Return ResourceManager.GetString("ViewFilter_s", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewFloors() As String
            Get
                Return ResourceManager.GetString("ViewFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewFloorStatus() As String
            Get
                Return ResourceManager.GetString("ViewFloorStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewGlobalIOs() As String
            Get
                Return ResourceManager.GetString("ViewGlobalIOs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewHardware() As String
            Get
                Return ResourceManager.GetString("ViewHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewInputs() As String
            Get
                Return ResourceManager.GetString("ViewInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewInputStatus() As String
            Get
                Return ResourceManager.GetString("ViewInputStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIntrusionPartitionStatus() As String
            Get
                Return ResourceManager.GetString("ViewIntrusionPartitionStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIntrusionUsers() As String
            Get
                Return ResourceManager.GetString("ViewIntrusionUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIntrusionZoneStatus() As String
            Get
                Return ResourceManager.GetString("ViewIntrusionZoneStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIOCBInputStatus() As String
            Get
                Return ResourceManager.GetString("ViewIOCBInputStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIOCBOutputStatus() As String
            Get
                Return ResourceManager.GetString("ViewIOCBOutputStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewIOCBs() As String
            Get
                Return ResourceManager.GetString("ViewIOCBs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewMaps() As String
            Get
                Return ResourceManager.GetString("ViewMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewOnlineTransactions() As String
            Get
                Return ResourceManager.GetString("ViewOnlineTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewOptionalFields() As String
            Get
                Return ResourceManager.GetString("ViewOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewOptionalFieldValues() As String
            Get
                Return ResourceManager.GetString("ViewOptionalFieldValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewOutputStatus() As String
            Get
                Return ResourceManager.GetString("ViewOutputStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewPanelStatus() As String
            Get
                Return ResourceManager.GetString("ViewPanelStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewPartitions() As String
            Get
                Return ResourceManager.GetString("ViewPartitions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewPeople() As String
            Get
                Return ResourceManager.GetString("ViewPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewPriorities() As String
            Get
                Return ResourceManager.GetString("ViewPriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewScheduleStatus() As String
            Get
                Return ResourceManager.GetString("ViewScheduleStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewSiteInformation() As String
            Get
                Return ResourceManager.GetString("ViewSiteInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewSounds() As String
            Get
                Return ResourceManager.GetString("ViewSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewUsers() As String
            Get
                Return ResourceManager.GetString("ViewUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewVisits() As String
            Get
                Return ResourceManager.GetString("ViewVisits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewZones() As String
            Get
                Return ResourceManager.GetString("ViewZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Visit() As String
            Get
                Return ResourceManager.GetString("Visit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitCancelled() As String
            Get
                Return ResourceManager.GetString("VisitCancelled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitDelayed() As String
            Get
                Return ResourceManager.GetString("VisitDelayed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Visitor() As String
            Get
                Return ResourceManager.GetString("Visitor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitorList() As String
            Get
                Return ResourceManager.GetString("VisitorList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitorsArrived() As String
            Get
                Return ResourceManager.GetString("VisitorsArrived", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WebSite() As String
            Get
                Return ResourceManager.GetString("WebSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Wednesday() As String
            Get
                Return ResourceManager.GetString("Wednesday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Width() As String
            Get
                Return ResourceManager.GetString("Width", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Year() As String
            Get
                Return ResourceManager.GetString("Year", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property YourDatabaseIsOld() As String
            Get
                Return ResourceManager.GetString("YourDatabaseIsOld", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
