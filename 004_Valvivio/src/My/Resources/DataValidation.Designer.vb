Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Public Class DataValidation

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.DataValidation", GetType(DataValidation).Assembly)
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
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property AdditionalLicenseRegisterBeforeBasicLicense() As String
            Get
                Return ResourceManager.GetString("AdditionalLicenseRegisterBeforeBasicLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AdditionalLicensesBasicEnterpriseMissing() As String
            Get
                Return ResourceManager.GetString("AdditionalLicensesBasicEnterpriseMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AdditionalLicensesBasicMissing() As String
            Get
                Return ResourceManager.GetString("AdditionalLicensesBasicMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedLoggingReasonCannotBeDeleted() As String
            Get
                Return ResourceManager.GetString("AssignedLoggingReasonCannotBeDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedPersonTypeCannotBeDeleted() As String
            Get
                Return ResourceManager.GetString("AssignedPersonTypeCannotBeDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AssignedTimeZoneCannotBeDeleted() As String
            Get
                Return ResourceManager.GetString("AssignedTimeZoneCannotBeDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AutoGeneratePINRequired() As String
            Get
                Return ResourceManager.GetString("AutoGeneratePINRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AvigilonChannelRange() As String
            Get
                Return ResourceManager.GetString("AvigilonChannelRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BatchRange() As String
            Get
                Return ResourceManager.GetString("BatchRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotChangeSetting() As String
            Get
                Return ResourceManager.GetString("CannotChangeSetting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CantDeactivateUser() As String
            Get
                Return ResourceManager.GetString("CantDeactivateUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardNumberInUse() As String
            Get
                Return ResourceManager.GetString("CardNumberInUse", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardNumberOutOfRange() As String
            Get
                Return ResourceManager.GetString("CardNumberOutOfRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CardNumberRange() As String
            Get
                Return ResourceManager.GetString("CardNumberRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ChannelRange() As String
            Get
                Return ResourceManager.GetString("ChannelRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CommunicationServerExists() As String
            Get
                Return ResourceManager.GetString("CommunicationServerExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ComplexPasswordAlreadyEnabled() As String
            Get
                Return ResourceManager.GetString("ComplexPasswordAlreadyEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialInSiteNotSeen() As String
            Get
                Return ResourceManager.GetString("CredentialInSiteNotSeen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialOldFirmware() As String
            Get
                Return ResourceManager.GetString("CredentialOldFirmware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentUserTypeChange() As String
            Get
                Return ResourceManager.GetString("CurrentUserTypeChange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomIDRegexFail() As String
            Get
                Return ResourceManager.GetString("CustomIDRegexFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomTransactionNameExistsFor() As String
            Get
                Return ResourceManager.GetString("CustomTransactionNameExistsFor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomUniqueIdentifierAlreadyUsed() As String
            Get
                Return ResourceManager.GetString("CustomUniqueIdentifierAlreadyUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomUniqueIdentifierRequired() As String
            Get
                Return ResourceManager.GetString("CustomUniqueIdentifierRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DataTypeDate() As String
            Get
                Return ResourceManager.GetString("DataTypeDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DataTypeEmail() As String
            Get
                Return ResourceManager.GetString("DataTypeEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPersonTypeCannotBeDeleted() As String
            Get
                Return ResourceManager.GetString("DefaultPersonTypeCannotBeDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceAndTransationUsed() As String
            Get
                Return ResourceManager.GetString("DeviceAndTransationUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DSCRequiredPIN() As String
            Get
                Return ResourceManager.GetString("DSCRequiredPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DuplicateLicenses() As String
            Get
                Return ResourceManager.GetString("DuplicateLicenses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DuringTimeZoneHasToBeChecked() As String
            Get
                Return ResourceManager.GetString("DuringTimeZoneHasToBeChecked", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EndBeforeStart() As String
            Get
                Return ResourceManager.GetString("EndBeforeStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumAESKeyLength() As String
            Get
                Return ResourceManager.GetString("EnumAESKeyLength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumBaudRate() As String
            Get
                Return ResourceManager.GetString("EnumBaudRate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumCommsType() As String
            Get
                Return ResourceManager.GetString("EnumCommsType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumDay() As String
            Get
                Return ResourceManager.GetString("EnumDay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumDirection() As String
            Get
                Return ResourceManager.GetString("EnumDirection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumInputOperator() As String
            Get
                Return ResourceManager.GetString("EnumInputOperator", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumLoggingLevel() As String
            Get
                Return ResourceManager.GetString("EnumLoggingLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumPanelStatus() As String
            Get
                Return ResourceManager.GetString("EnumPanelStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumTroubleStatus() As String
            Get
                Return ResourceManager.GetString("EnumTroubleStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumVideoDevice() As String
            Get
                Return ResourceManager.GetString("EnumVideoDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnumVisitStatus() As String
            Get
                Return ResourceManager.GetString("EnumVisitStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlex10000Max() As String
            Get
                Return ResourceManager.GetString("EPlex10000Max", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlex3000Max() As String
            Get
                Return ResourceManager.GetString("EPlex3000Max", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexOverlappingSchedule() As String
            Get
                Return ResourceManager.GetString("EPlexOverlappingSchedule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexOverMaxWithGroupChange() As String
            Get
                Return ResourceManager.GetString("EPlexOverMaxWithGroupChange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexPINRequired() As String
            Get
                Return ResourceManager.GetString("EPlexPINRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexScheduleAssigned() As String
            Get
                Return ResourceManager.GetString("EPlexScheduleAssigned", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexSchedules1TPperday() As String
            Get
                Return ResourceManager.GetString("EPlexSchedules1TPperday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexScheduleTPCannotCross() As String
            Get
                Return ResourceManager.GetString("EPlexScheduleTPCannotCross", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettingHasEscalationDuring() As String
            Get
                Return ResourceManager.GetString("EventSettingHasEscalationDuring", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettingHasEscalationOutside() As String
            Get
                Return ResourceManager.GetString("EventSettingHasEscalationOutside", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExceededMaxGroupsPerSite() As String
            Get
                Return ResourceManager.GetString("ExceededMaxGroupsPerSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedLoginAccountLockedOutException() As String
            Get
                Return ResourceManager.GetString("FailedLoginAccountLockedOutException", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorsBankNotFound() As String
            Get
                Return ResourceManager.GetString("FloorsBankNotFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FromDateGreaterThanToDate() As String
            Get
                Return ResourceManager.GetString("FromDateGreaterThanToDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewayFW2076orHigher() As String
            Get
                Return ResourceManager.GetString("GatewayFW2076orHigher", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GreaterUserType() As String
            Get
                Return ResourceManager.GetString("GreaterUserType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GreaterUserTypeThanCurrentPrincipal() As String
            Get
                Return ResourceManager.GetString("GreaterUserTypeThanCurrentPrincipal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupAlreadyExists() As String
            Get
                Return ResourceManager.GetString("GroupAlreadyExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupNotAppliedToCredential() As String
            Get
                Return ResourceManager.GetString("GroupNotAppliedToCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupNotInSite() As String
            Get
                Return ResourceManager.GetString("GroupNotInSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupOutOfRange() As String
            Get
                Return ResourceManager.GetString("GroupOutOfRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupRangeAIsRequired() As String
            Get
                Return ResourceManager.GetString("GroupRangeAIsRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Groups() As String
            Get
                Return ResourceManager.GetString("Groups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HasEPlexGroupAssignment() As String
            Get
                Return ResourceManager.GetString("HasEPlexGroupAssignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HasEventSettingFor() As String
            Get
                Return ResourceManager.GetString("HasEventSettingFor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayWithThisDateExists() As String
            Get
                Return ResourceManager.GetString("HolidayWithThisDateExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncorrectFileFormatFileOutputPath() As String
            Get
                Return ResourceManager.GetString("IncorrectFileFormatFileOutputPath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputToScheduleNA() As String
            Get
                Return ResourceManager.GetString("InputToScheduleNA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionIPComms() As String
            Get
                Return ResourceManager.GetString("IntrusionIPComms", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidAccountNumber() As String
            Get
                Return ResourceManager.GetString("InvalidAccountNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidCorporateID() As String
            Get
                Return ResourceManager.GetString("InvalidCorporateID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidImageContent() As String
            Get
                Return ResourceManager.GetString("InvalidImageContent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidImageSize() As String
            Get
                Return ResourceManager.GetString("InvalidImageSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidLicense() As String
            Get
                Return ResourceManager.GetString("InvalidLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidRegistrationUnlockCode() As String
            Get
                Return ResourceManager.GetString("InvalidRegistrationUnlockCode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidUnlockTime() As String
            Get
                Return ResourceManager.GetString("InvalidUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsCommandCard() As String
            Get
                Return ResourceManager.GetString("IsCommandCard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property KabaIntegratedModeAlreadyEnabled() As String
            Get
                Return ResourceManager.GetString("KabaIntegratedModeAlreadyEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValvivioPanelOnlyBank() As String
            Get
                Return ResourceManager.GetString("ValvivioPanelOnlyBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property KONEHostLength() As String
            Get
                Return ResourceManager.GetString("KONEHostLength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property KONEPanelOnlyBank() As String
            Get
                Return ResourceManager.GetString("KONEPanelOnlyBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactAddress() As String
            Get
                Return ResourceManager.GetString("LengthAppContactAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactCity() As String
            Get
                Return ResourceManager.GetString("LengthAppContactCity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactClientName() As String
            Get
                Return ResourceManager.GetString("LengthAppContactClientName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactContactName() As String
            Get
                Return ResourceManager.GetString("LengthAppContactContactName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactCountry() As String
            Get
                Return ResourceManager.GetString("LengthAppContactCountry", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactFax() As String
            Get
                Return ResourceManager.GetString("LengthAppContactFax", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactPhone() As String
            Get
                Return ResourceManager.GetString("LengthAppContactPhone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactPostalCode() As String
            Get
                Return ResourceManager.GetString("LengthAppContactPostalCode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthAppContactProvince() As String
            Get
                Return ResourceManager.GetString("LengthAppContactProvince", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthColor() As String
            Get
                Return ResourceManager.GetString("LengthColor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthColumn() As String
            Get
                Return ResourceManager.GetString("LengthColumn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthCommand() As String
            Get
                Return ResourceManager.GetString("LengthCommand", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthComments() As String
            Get
                Return ResourceManager.GetString("LengthComments", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthCommsLocation() As String
            Get
                Return ResourceManager.GetString("LengthCommsLocation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthCorporateID() As String
            Get
                Return ResourceManager.GetString("LengthCorporateID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthCredentialDescription() As String
            Get
                Return ResourceManager.GetString("LengthCredentialDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthCustomUniqueIdentifier() As String
            Get
                Return ResourceManager.GetString("LengthCustomUniqueIdentifier", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthDefaultGateway() As String
            Get
                Return ResourceManager.GetString("LengthDefaultGateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthDescription() As String
            Get
                Return ResourceManager.GetString("LengthDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthDNSServer() As String
            Get
                Return ResourceManager.GetString("LengthDNSServer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthDomain() As String
            Get
                Return ResourceManager.GetString("LengthDomain", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthEmails() As String
            Get
                Return ResourceManager.GetString("LengthEmails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthEmergencyContact() As String
            Get
                Return ResourceManager.GetString("LengthEmergencyContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthEncryptionKey() As String
            Get
                Return ResourceManager.GetString("LengthEncryptionKey", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthEPlexMasterPIN() As String
            Get
                Return ResourceManager.GetString("LengthEPlexMasterPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthFaxNumber() As String
            Get
                Return ResourceManager.GetString("LengthFaxNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthFirmwareVersion() As String
            Get
                Return ResourceManager.GetString("LengthFirmwareVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthFrom() As String
            Get
                Return ResourceManager.GetString("LengthFrom", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthGivenName() As String
            Get
                Return ResourceManager.GetString("LengthGivenName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthHost() As String
            Get
                Return ResourceManager.GetString("LengthHost", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthIPAddress() As String
            Get
                Return ResourceManager.GetString("LengthIPAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthLocation() As String
            Get
                Return ResourceManager.GetString("LengthLocation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthMACAddress() As String
            Get
                Return ResourceManager.GetString("LengthMACAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthMiddleName() As String
            Get
                Return ResourceManager.GetString("LengthMiddleName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthName() As String
            Get
                Return ResourceManager.GetString("LengthName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthOffName() As String
            Get
                Return ResourceManager.GetString("LengthOffName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthOutputFilePath() As String
            Get
                Return ResourceManager.GetString("LengthOutputFilePath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthPanelPassword() As String
            Get
                Return ResourceManager.GetString("LengthPanelPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthPassword() As String
            Get
                Return ResourceManager.GetString("LengthPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthPhoneNumber() As String
            Get
                Return ResourceManager.GetString("LengthPhoneNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthReason() As String
            Get
                Return ResourceManager.GetString("LengthReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthReplyTo() As String
            Get
                Return ResourceManager.GetString("LengthReplyTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthSiteName() As String
            Get
                Return ResourceManager.GetString("LengthSiteName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthSubnetMask() As String
            Get
                Return ResourceManager.GetString("LengthSubnetMask", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthSurname() As String
            Get
                Return ResourceManager.GetString("LengthSurname", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthOptionalFieldValue() As String
            Get
                Return ResourceManager.GetString("LengthOptionalFieldValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthUser() As String
            Get
                Return ResourceManager.GetString("LengthUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthUserName() As String
            Get
                Return ResourceManager.GetString("LengthUserName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthUserPassword() As String
            Get
                Return ResourceManager.GetString("LengthUserPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthValue() As String
            Get
                Return ResourceManager.GetString("LengthValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LengthWebsite() As String
            Get
                Return ResourceManager.GetString("LengthWebsite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterCredentialRequired() As String
            Get
                Return ResourceManager.GetString("MasterCredentialRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MasterPINCannotBeDefault() As String
            Get
                Return ResourceManager.GetString("MasterPINCannotBeDefault", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MaxEPlexHolidays() As String
            Get
                Return ResourceManager.GetString("MaxEPlexHolidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MaximumOptionalFields() As String
            Get
                Return ResourceManager.GetString("MaximumOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MinSchedules() As String
            Get
                Return ResourceManager.GetString("MinSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MustBeVisitorGroup() As String
            Get
                Return ResourceManager.GetString("MustBeVisitorGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MustBeVisitorType() As String
            Get
                Return ResourceManager.GetString("MustBeVisitorType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MustHaveChannel() As String
            Get
                Return ResourceManager.GetString("MustHaveChannel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NameRequired() As String
            Get
                Return ResourceManager.GetString("NameRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoActiveDirectoryLicenseAvailable() As String
            Get
                Return ResourceManager.GetString("NoActiveDirectoryLicenseAvailable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAddPeople() As String
            Get
                Return ResourceManager.GetString("NoAddPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAddVisit() As String
            Get
                Return ResourceManager.GetString("NoAddVisit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAssignedGroups() As String
            Get
                Return ResourceManager.GetString("NoAssignedGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAvailableClientLicenses() As String
            Get
                Return ResourceManager.GetString("NoAvailableClientLicenses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAvailableEnterpriseLockoutLicenses() As String
            Get
                Return ResourceManager.GetString("NoAvailableEnterpriseLockoutLicenses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoAvailableReverseNetworkLicenses() As String
            Get
                Return ResourceManager.GetString("NoAvailableReverseNetworkLicenses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoCardScanningLicenseAvailable() As String
            Get
                Return ResourceManager.GetString("NoCardScanningLicenseAvailable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoDeletePermission() As String
            Get
                Return ResourceManager.GetString("NoDeletePermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoEditCredential() As String
            Get
                Return ResourceManager.GetString("NoEditCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoEditPeople() As String
            Get
                Return ResourceManager.GetString("NoEditPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoFeaturePermission() As String
            Get
                Return ResourceManager.GetString("NoFeaturePermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoFullSQLLicense() As String
            Get
                Return ResourceManager.GetString("NoFullSQLLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoIntrusionLicenseAvailable() As String
            Get
                Return ResourceManager.GetString("NoIntrusionLicenseAvailable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoKONELicenseAvailable() As String
            Get
                Return ResourceManager.GetString("NoKONELicenseAvailable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoMapsOnSite() As String
            Get
                Return ResourceManager.GetString("NoMapsOnSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoMobileBLEConfiguration() As String
            Get
                Return ResourceManager.GetString("NoMobileBLEConfiguration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermission() As String
            Get
                Return ResourceManager.GetString("NoPermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToAdd() As String
            Get
                Return ResourceManager.GetString("NoPermissionToAdd", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToDelete() As String
            Get
                Return ResourceManager.GetString("NoPermissionToDelete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToDeleteSystemUsers() As String
            Get
                Return ResourceManager.GetString("NoPermissionToDeleteSystemUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToEdit() As String
            Get
                Return ResourceManager.GetString("NoPermissionToEdit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToRunReport() As String
            Get
                Return ResourceManager.GetString("NoPermissionToRunReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToView() As String
            Get
                Return ResourceManager.GetString("NoPermissionToView", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPersonSiteEnrollment() As String
            Get
                Return ResourceManager.GetString("NoPersonSiteEnrollment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedDefaultOffDays() As String
            Get
                Return ResourceManager.GetString("NoSelectedDefaultOffDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedDefaultOffTime() As String
            Get
                Return ResourceManager.GetString("NoSelectedDefaultOffTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedDGALReaders() As String
            Get
                Return ResourceManager.GetString("NoSelectedDGALReaders", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedDGALTimeZone() As String
            Get
                Return ResourceManager.GetString("NoSelectedDGALTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedEGALFloors() As String
            Get
                Return ResourceManager.GetString("NoSelectedEGALFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedEGALTimeZone() As String
            Get
                Return ResourceManager.GetString("NoSelectedEGALTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedGroup() As String
            Get
                Return ResourceManager.GetString("NoSelectedGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSelectedSite() As String
            Get
                Return ResourceManager.GetString("NoSelectedSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotAllowedToSetAntipassbackTime() As String
            Get
                Return ResourceManager.GetString("NotAllowedToSetAntipassbackTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotEnoughLockoutLicenses() As String
            Get
                Return ResourceManager.GetString("NotEnoughLockoutLicenses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoTimeZonesInSite() As String
            Get
                Return ResourceManager.GetString("NoTimeZonesInSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotInKabaMode() As String
            Get
                Return ResourceManager.GetString("NotInKabaMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotValidUser() As String
            Get
                Return ResourceManager.GetString("NotValidUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoVideoDevicesOnSite() As String
            Get
                Return ResourceManager.GetString("NoVideoDevicesOnSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoVideoLicense() As String
            Get
                Return ResourceManager.GetString("NoVideoLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoViewCredentials() As String
            Get
                Return ResourceManager.GetString("NoViewCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoViewPeople() As String
            Get
                Return ResourceManager.GetString("NoViewPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoWebClient() As String
            Get
                Return ResourceManager.GetString("NoWebClient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoWebLicense() As String
            Get
                Return ResourceManager.GetString("NoWebLicense", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneCredentialFilter() As String
            Get
                Return ResourceManager.GetString("OneCredentialFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneDeviceFilter() As String
            Get
                Return ResourceManager.GetString("OneDeviceFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnePeopleCredentialFilter() As String
            Get
                Return ResourceManager.GetString("OnePeopleCredentialFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnePersonFilter() As String
            Get
                Return ResourceManager.GetString("OnePersonFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneScheduleFilter() As String
            Get
                Return ResourceManager.GetString("OneScheduleFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneTransactionFilter() As String
            Get
                Return ResourceManager.GetString("OneTransactionFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFieldTypeInvalid() As String
            Get
                Return ResourceManager.GetString("OptionalFieldTypeInvalid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFieldValueTypeInvalid() As String
            Get
                Return ResourceManager.GetString("OptionalFieldValueTypeInvalid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputDoesNotBelongToACU() As String
            Get
                Return ResourceManager.GetString("OutputDoesNotBelongToACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelSerialNumber() As String
            Get
                Return ResourceManager.GetString("PanelSerialNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PassageModeNotAvailable() As String
            Get
                Return ResourceManager.GetString("PassageModeNotAvailable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordComplexityCheckFailed() As String
            Get
                Return ResourceManager.GetString("PasswordComplexityCheckFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordDoesNotMatch() As String
            Get
                Return ResourceManager.GetString("PasswordDoesNotMatch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordLength() As String
            Get
                Return ResourceManager.GetString("PasswordLength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordMatchesExisting() As String
            Get
                Return ResourceManager.GetString("PasswordMatchesExisting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordRequired() As String
            Get
                Return ResourceManager.GetString("PasswordRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonInSiteNotSeen() As String
            Get
                Return ResourceManager.GetString("PersonInSiteNotSeen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonNoLongerExists() As String
            Get
                Return ResourceManager.GetString("PersonNoLongerExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonNotEPlexType() As String
            Get
                Return ResourceManager.GetString("PersonNotEPlexType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PINAlreadyUsed() As String
            Get
                Return ResourceManager.GetString("PINAlreadyUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PINMaxCountReached() As String
            Get
                Return ResourceManager.GetString("PINMaxCountReached", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseEnterNumberGreaterThan1() As String
            Get
                Return ResourceManager.GetString("PleaseEnterNumberGreaterThan1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseEnterNumberOfDays() As String
            Get
                Return ResourceManager.GetString("PleaseEnterNumberOfDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PriorityNumberRange() As String
            Get
                Return ResourceManager.GetString("PriorityNumberRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideAuxiliaryOutputsOrEmail() As String
            Get
                Return ResourceManager.GetString("ProvideAuxiliaryOutputsOrEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideBaudRate() As String
            Get
                Return ResourceManager.GetString("ProvideBaudRate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideDateValue() As String
            Get
                Return ResourceManager.GetString("ProvideDateValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideDualCustodyGroupRange() As String
            Get
                Return ResourceManager.GetString("ProvideDualCustodyGroupRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideDualCustodyMode() As String
            Get
                Return ResourceManager.GetString("ProvideDualCustodyMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideDualCustodySupervisorGroupRange() As String
            Get
                Return ResourceManager.GetString("ProvideDualCustodySupervisorGroupRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideEmailSentWaitTime() As String
            Get
                Return ResourceManager.GetString("ProvideEmailSentWaitTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideEmailTo() As String
            Get
                Return ResourceManager.GetString("ProvideEmailTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideFromAddress() As String
            Get
                Return ResourceManager.GetString("ProvideFromAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideGatewayChannels() As String
            Get
                Return ResourceManager.GetString("ProvideGatewayChannels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideGroupRangeEndGroup() As String
            Get
                Return ResourceManager.GetString("ProvideGroupRangeEndGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideGroupRangeStartGroup() As String
            Get
                Return ResourceManager.GetString("ProvideGroupRangeStartGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideIPAddress() As String
            Get
                Return ResourceManager.GetString("ProvideIPAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideNumberValue() As String
            Get
                Return ResourceManager.GetString("ProvideNumberValue", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideOptionalFieldName() As String
            Get
                Return ResourceManager.GetString("ProvideOptionalFieldName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvidePowerFailureDelay() As String
            Get
                Return ResourceManager.GetString("ProvidePowerFailureDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideRecieverCommsIP() As String
            Get
                Return ResourceManager.GetString("ProvideRecieverCommsIP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideSerialNumber() As String
            Get
                Return ResourceManager.GetString("ProvideSerialNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideSubType() As String
            Get
                Return ResourceManager.GetString("ProvideSubType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideThresholdEndDate() As String
            Get
                Return ResourceManager.GetString("ProvideThresholdEndDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideThresholdLimit() As String
            Get
                Return ResourceManager.GetString("ProvideThresholdLimit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideThresholdStartDate() As String
            Get
                Return ResourceManager.GetString("ProvideThresholdStartDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideTriggerAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("ProvideTriggerAuxiliaryOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideTriggerWaitTime() As String
            Get
                Return ResourceManager.GetString("ProvideTriggerWaitTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProvideValidEmails() As String
            Get
                Return ResourceManager.GetString("ProvideValidEmails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PutDoorsOutOfService() As String
            Get
                Return ResourceManager.GetString("PutDoorsOutOfService", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PutOutOfService() As String
            Get
                Return ResourceManager.GetString("PutOutOfService", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeAllowedLoginAttempts() As String
            Get
                Return ResourceManager.GetString("RangeAllowedLoginAttempts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeAntiPassbackTimedMinutes() As String
            Get
                Return ResourceManager.GetString("RangeAntiPassbackTimedMinutes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeAuxiliaryOutputTime() As String
            Get
                Return ResourceManager.GetString("RangeAuxiliaryOutputTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeDeleteDays() As String
            Get
                Return ResourceManager.GetString("RangeDeleteDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeEmailTime() As String
            Get
                Return ResourceManager.GetString("RangeEmailTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeLimitedUses() As String
            Get
                Return ResourceManager.GetString("RangeLimitedUses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeMonth() As String
            Get
                Return ResourceManager.GetString("RangeMonth", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangePowerFailureDelay() As String
            Get
                Return ResourceManager.GetString("RangePowerFailureDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeThresholdLimitedNumber() As String
            Get
                Return ResourceManager.GetString("RangeThresholdLimitedNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeTimeOut() As String
            Get
                Return ResourceManager.GetString("RangeTimeOut", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RangeWeek() As String
            Get
                Return ResourceManager.GetString("RangeWeek", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxBanks() As String
            Get
                Return ResourceManager.GetString("ReachedMaxBanks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxContactOptionalFields() As String
            Get
                Return ResourceManager.GetString("ReachedMaxContactOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxContacts() As String
            Get
                Return ResourceManager.GetString("ReachedMaxContacts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxFloors() As String
            Get
                Return ResourceManager.GetString("ReachedMaxFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxIORules() As String
            Get
                Return ResourceManager.GetString("ReachedMaxIORules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxPeople() As String
            Get
                Return ResourceManager.GetString("ReachedMaxPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxSchedules() As String
            Get
                Return ResourceManager.GetString("ReachedMaxSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxSiteHolidays() As String
            Get
                Return ResourceManager.GetString("ReachedMaxSiteHolidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReachedMaxTimeZones() As String
            Get
                Return ResourceManager.GetString("ReachedMaxTimeZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReadersACUNotFound() As String
            Get
                Return ResourceManager.GetString("ReadersACUNotFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceDayError() As String
            Get
                Return ResourceManager.GetString("RecurrenceDayError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceMonthError() As String
            Get
                Return ResourceManager.GetString("RecurrenceMonthError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecurrenceWeekError() As String
            Get
                Return ResourceManager.GetString("RecurrenceWeekError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RefreshTime() As String
            Get
                Return ResourceManager.GetString("RefreshTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAccessDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredAccessDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAccessibility() As String
            Get
                Return ResourceManager.GetString("RequiredAccessibility", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAccessRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredAccessRelayUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAntiPassback() As String
            Get
                Return ResourceManager.GetString("RequiredAntiPassback", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAntiPassbackMode() As String
            Get
                Return ResourceManager.GetString("RequiredAntiPassbackMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactAddress() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactCity() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactCity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactClientName() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactClientName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactCountry() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactCountry", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactPostalCode() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactPostalCode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAppContactProvince() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactProvince", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredArmedStatus() As String
            Get
                Return ResourceManager.GetString("RequiredArmedStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredArmedStatusReason() As String
            Get
                Return ResourceManager.GetString("RequiredArmedStatusReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredArrival() As String
            Get
                Return ResourceManager.GetString("RequiredArrival", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAuthenticationType() As String
            Get
                Return ResourceManager.GetString("RequiredAuthenticationType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredAutoUpdate() As String
            Get
                Return ResourceManager.GetString("RequiredAutoUpdate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredBackupTime() As String
            Get
                Return ResourceManager.GetString("RequiredBackupTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredBulkClearing() As String
            Get
                Return ResourceManager.GetString("RequiredBulkClearing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredBuzzerVolume() As String
            Get
                Return ResourceManager.GetString("RequiredBuzzerVolume", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCamera() As String
            Get
                Return ResourceManager.GetString("RequiredCamera", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCameraNumber() As String
            Get
                Return ResourceManager.GetString("RequiredCameraNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCameraType() As String
            Get
                Return ResourceManager.GetString("RequiredCameraType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCardNumber() As String
            Get
                Return ResourceManager.GetString("RequiredCardNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredColor() As String
            Get
                Return ResourceManager.GetString("RequiredColor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCommand() As String
            Get
                Return ResourceManager.GetString("RequiredCommand", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCommsLocation() As String
            Get
                Return ResourceManager.GetString("RequiredCommsLocation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCommsPort() As String
            Get
                Return ResourceManager.GetString("RequiredCommsPort", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCommunicationProtocol() As String
            Get
                Return ResourceManager.GetString("RequiredCommunicationProtocol", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredConnectionType() As String
            Get
                Return ResourceManager.GetString("RequiredConnectionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredContactPerson() As String
            Get
                Return ResourceManager.GetString("RequiredContactPerson", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDate() As String
            Get
                Return ResourceManager.GetString("RequiredDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDateSettings() As String
            Get
                Return ResourceManager.GetString("RequiredDateSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDefaultArmedStatus() As String
            Get
                Return ResourceManager.GetString("RequiredDefaultArmedStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDelay() As String
            Get
                Return ResourceManager.GetString("RequiredDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDescription() As String
            Get
                Return ResourceManager.GetString("RequiredDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDevice() As String
            Get
                Return ResourceManager.GetString("RequiredDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDeviceStatus() As String
            Get
                Return ResourceManager.GetString("RequiredDeviceStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDeviceType() As String
            Get
                Return ResourceManager.GetString("RequiredDeviceType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDHCP() As String
            Get
                Return ResourceManager.GetString("RequiredDHCP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDirection() As String
            Get
                Return ResourceManager.GetString("RequiredDirection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDomain() As String
            Get
                Return ResourceManager.GetString("RequiredDomain", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDoorOperationMode() As String
            Get
                Return ResourceManager.GetString("RequiredDoorOperationMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDualCustodyOffMode() As String
            Get
                Return ResourceManager.GetString("RequiredDualCustodyOffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDualCustodyOnMode() As String
            Get
                Return ResourceManager.GetString("RequiredDualCustodyOnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDualCustodyTimeout() As String
            Get
                Return ResourceManager.GetString("RequiredDualCustodyTimeout", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredDuringTimeZone() As String
            Get
                Return ResourceManager.GetString("RequiredDuringTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEmail() As String
            Get
                Return ResourceManager.GetString("RequiredEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEmergencyContact() As String
            Get
                Return ResourceManager.GetString("RequiredEmergencyContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEmergencyContactNumber() As String
            Get
                Return ResourceManager.GetString("RequiredEmergencyContactNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEnableSSL() As String
            Get
                Return ResourceManager.GetString("RequiredEnableSSL", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEPlexDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredEPlexDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredEPlexMasterPIN() As String
            Get
                Return ResourceManager.GetString("RequiredEPlexMasterPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredFloor() As String
            Get
                Return ResourceManager.GetString("RequiredFloor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredFloorSelectionTime() As String
            Get
                Return ResourceManager.GetString("RequiredFloorSelectionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredFunctionType() As String
            Get
                Return ResourceManager.GetString("RequiredFunctionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGivenName() As String
            Get
                Return ResourceManager.GetString("RequiredGivenName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGlobalIODoorAlarmTripped() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalIODoorAlarmTripped", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGlobalIODoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalIODoorHeldOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGlobalMessage() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGroupActive() As String
            Get
                Return ResourceManager.GetString("RequiredGroupActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGroupNumber() As String
            Get
                Return ResourceManager.GetString("RequiredGroupNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGroupRange() As String
            Get
                Return ResourceManager.GetString("RequiredGroupRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredHeight() As String
            Get
                Return ResourceManager.GetString("RequiredHeight", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredHolidayType() As String
            Get
                Return ResourceManager.GetString("RequiredHolidayType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredHost() As String
            Get
                Return ResourceManager.GetString("RequiredHost", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredImage() As String
            Get
                Return ResourceManager.GetString("RequiredImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredImageExtension() As String
            Get
                Return ResourceManager.GetString("RequiredImageExtension", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredImageType() As String
            Get
                Return ResourceManager.GetString("RequiredImageType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredInput() As String
            Get
                Return ResourceManager.GetString("RequiredInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIntrusionDelay() As String
            Get
                Return ResourceManager.GetString("RequiredIntrusionDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIntrusionUserPIN() As String
            Get
                Return ResourceManager.GetString("RequiredIntrusionUserPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIOCBRuleMode() As String
            Get
                Return ResourceManager.GetString("RequiredIOCBRuleMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIORuleInput() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIORuleOutput() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIORuleOutputPanel() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleOutputPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIsActive() As String
            Get
                Return ResourceManager.GetString("RequiredIsActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIsEPlexGroup() As String
            Get
                Return ResourceManager.GetString("RequiredIsEPlexGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIsMaster() As String
            Get
                Return ResourceManager.GetString("RequiredIsMaster", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIsVisitor() As String
            Get
                Return ResourceManager.GetString("RequiredIsVisitor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredIsVisitorGroup() As String
            Get
                Return ResourceManager.GetString("RequiredIsVisitorGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredLastUpdate() As String
            Get
                Return ResourceManager.GetString("RequiredLastUpdate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredLastUpdateBy() As String
            Get
                Return ResourceManager.GetString("RequiredLastUpdateBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredLockModel() As String
            Get
                Return ResourceManager.GetString("RequiredLockModel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredLoggingFilterType() As String
            Get
                Return ResourceManager.GetString("RequiredLoggingFilterType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredLoggingLevel() As String
            Get
                Return ResourceManager.GetString("RequiredLoggingLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredManagerPIN() As String
            Get
                Return ResourceManager.GetString("RequiredManagerPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredManualPassageDuration() As String
            Get
                Return ResourceManager.GetString("RequiredManualPassageDuration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredMap() As String
            Get
                Return ResourceManager.GetString("RequiredMap", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredName() As String
            Get
                Return ResourceManager.GetString("RequiredName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredNumber() As String
            Get
                Return ResourceManager.GetString("RequiredNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredOffName() As String
            Get
                Return ResourceManager.GetString("RequiredOffName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredOutput() As String
            Get
                Return ResourceManager.GetString("RequiredOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPanel() As String
            Get
                Return ResourceManager.GetString("RequiredPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPartitionStatus() As String
            Get
                Return ResourceManager.GetString("RequiredPartitionStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPassageMode() As String
            Get
                Return ResourceManager.GetString("RequiredPassageMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPassword() As String
            Get
                Return ResourceManager.GetString("RequiredPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPedestal() As String
            Get
                Return ResourceManager.GetString("RequiredPedestal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPersonID() As String
            Get
                Return ResourceManager.GetString("RequiredPersonID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPersonIsActive() As String
            Get
                Return ResourceManager.GetString("RequiredPersonIsActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPhotoResize() As String
            Get
                Return ResourceManager.GetString("RequiredPhotoResize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPIN() As String
            Get
                Return ResourceManager.GetString("RequiredPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPollingSuspended() As String
            Get
                Return ResourceManager.GetString("RequiredPollingSuspended", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPort() As String
            Get
                Return ResourceManager.GetString("RequiredPort", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredPresent3Mode() As String
            Get
                Return ResourceManager.GetString("RequiredPresent3Mode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredReason() As String
            Get
                Return ResourceManager.GetString("RequiredReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredRecurrenceMode() As String
            Get
                Return ResourceManager.GetString("RequiredRecurrenceMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredRelayUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredReportFormat() As String
            Get
                Return ResourceManager.GetString("RequiredReportFormat", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredRTE() As String
            Get
                Return ResourceManager.GetString("RequiredRTE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredSecurityLevel() As String
            Get
                Return ResourceManager.GetString("RequiredSecurityLevel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredSendPicture() As String
            Get
                Return ResourceManager.GetString("RequiredSendPicture", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredShuntOnly() As String
            Get
                Return ResourceManager.GetString("RequiredShuntOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredShuntTimer() As String
            Get
                Return ResourceManager.GetString("RequiredShuntTimer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredSound() As String
            Get
                Return ResourceManager.GetString("RequiredSound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredSurname() As String
            Get
                Return ResourceManager.GetString("RequiredSurname", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTamperCount() As String
            Get
                Return ResourceManager.GetString("RequiredTamperCount", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTelephoneSelectionTime() As String
            Get
                Return ResourceManager.GetString("RequiredTelephoneSelectionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTimer() As String
            Get
                Return ResourceManager.GetString("RequiredTimer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTimeZone() As String
            Get
                Return ResourceManager.GetString("RequiredTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTimeZoneMode() As String
            Get
                Return ResourceManager.GetString("RequiredTimeZoneMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTransactionSettingsActive() As String
            Get
                Return ResourceManager.GetString("RequiredTransactionSettingsActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredTransactionType() As String
            Get
                Return ResourceManager.GetString("RequiredTransactionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredUseDaylightSavingsTime() As String
            Get
                Return ResourceManager.GetString("RequiredUseDaylightSavingsTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredUseNonDefault() As String
            Get
                Return ResourceManager.GetString("RequiredUseNonDefault", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredUserName() As String
            Get
                Return ResourceManager.GetString("RequiredUserName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredValidFromTime() As String
            Get
                Return ResourceManager.GetString("RequiredValidFromTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredValidToTime() As String
            Get
                Return ResourceManager.GetString("RequiredValidToTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredVideoDevice() As String
            Get
                Return ResourceManager.GetString("RequiredVideoDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredWidth() As String
            Get
                Return ResourceManager.GetString("RequiredWidth", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredWireless() As String
            Get
                Return ResourceManager.GetString("RequiredWireless", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredZoneStatus() As String
            Get
                Return ResourceManager.GetString("RequiredZoneStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ScheduleNoLongerExists() As String
            Get
                Return ResourceManager.GetString("ScheduleNoLongerExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectACU() As String
            Get
                Return ResourceManager.GetString("SelectACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectACUBeforeIOOutput() As String
            Get
                Return ResourceManager.GetString("SelectACUBeforeIOOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectAntipassbackTime() As String
            Get
                Return ResourceManager.GetString("SelectAntipassbackTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectAOonSameACU() As String
            Get
                Return ResourceManager.GetString("SelectAOonSameACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectDefaultTimeZone() As String
            Get
                Return ResourceManager.GetString("SelectDefaultTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectDisabledReason() As String
            Get
                Return ResourceManager.GetString("SelectDisabledReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectECUsBank() As String
            Get
                Return ResourceManager.GetString("SelectECUsBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectGroupRangeEndGreaterThanStart() As String
            Get
                Return ResourceManager.GetString("SelectGroupRangeEndGreaterThanStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectGroupRangeStartLessThanEnd() As String
            Get
                Return ResourceManager.GetString("SelectGroupRangeStartLessThanEnd", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectInput() As String
            Get
                Return ResourceManager.GetString("SelectInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectOperator() As String
            Get
                Return ResourceManager.GetString("SelectOperator", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectOutput() As String
            Get
                Return ResourceManager.GetString("SelectOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectOutputPanel() As String
            Get
                Return ResourceManager.GetString("SelectOutputPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("SelectRelayUnlockTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectSecondaryInput() As String
            Get
                Return ResourceManager.GetString("SelectSecondaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectSecondaryInputDifferentFromPrimary() As String
            Get
                Return ResourceManager.GetString("SelectSecondaryInputDifferentFromPrimary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectTimeZone() As String
            Get
                Return ResourceManager.GetString("SelectTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidDelay() As String
            Get
                Return ResourceManager.GetString("SelectValidDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidFromDate() As String
            Get
                Return ResourceManager.GetString("SelectValidFromDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidInputType() As String
            Get
                Return ResourceManager.GetString("SelectValidInputType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidManufacturerType() As String
            Get
                Return ResourceManager.GetString("SelectValidManufacturerType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidOutput() As String
            Get
                Return ResourceManager.GetString("SelectValidOutput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidOutputType() As String
            Get
                Return ResourceManager.GetString("SelectValidOutputType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidPortNumber() As String
            Get
                Return ResourceManager.GetString("SelectValidPortNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidPrimaryInput() As String
            Get
                Return ResourceManager.GetString("SelectValidPrimaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidSecondaryInput() As String
            Get
                Return ResourceManager.GetString("SelectValidSecondaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValidToDate() As String
            Get
                Return ResourceManager.GetString("SelectValidToDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SelectValueForCommPort() As String
            Get
                Return ResourceManager.GetString("SelectValueForCommPort", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SerialNumberExists() As String
            Get
                Return ResourceManager.GetString("SerialNumberExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SerialNumberInvalid() As String
            Get
                Return ResourceManager.GetString("SerialNumberInvalid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SerialNumberInvalidFormat() As String
            Get
                Return ResourceManager.GetString("SerialNumberInvalidFormat", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SIDAlreadyUsed() As String
            Get
                Return ResourceManager.GetString("SIDAlreadyUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SidExists() As String
            Get
                Return ResourceManager.GetString("SidExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SiteHoliday() As String
            Get
                Return ResourceManager.GetString("SiteHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SpecifyExpiry() As String
            Get
                Return ResourceManager.GetString("SpecifyExpiry", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TextColor() As String
            Get
                Return ResourceManager.GetString("TextColor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TimeZoneWasDeleted() As String
            Get
                Return ResourceManager.GetString("TimeZoneWasDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ToDateBeforeFromDate() As String
            Get
                Return ResourceManager.GetString("ToDateBeforeFromDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TooManyCredentialsPerSite() As String
            Get
                Return ResourceManager.GetString("TooManyCredentialsPerSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TypeDate() As String
            Get
                Return ResourceManager.GetString("TypeDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UDPHostLength() As String
            Get
                Return ResourceManager.GetString("UDPHostLength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnableToAddPersonToSite() As String
            Get
                Return ResourceManager.GetString("UnableToAddPersonToSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnableToRemovePersonFromSite() As String
            Get
                Return ResourceManager.GetString("UnableToRemovePersonFromSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnableToSetIntrusionuser() As String
            Get
                Return ResourceManager.GetString("UnableToSetIntrusionuser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnsupportedFileFormat() As String
            Get
                Return ResourceManager.GetString("UnsupportedFileFormat", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserInSiteNotSeen() As String
            Get
                Return ResourceManager.GetString("UserInSiteNotSeen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserMustHave1Site() As String
            Get
                Return ResourceManager.GetString("UserMustHave1Site", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserNameAlreadyExists() As String
            Get
                Return ResourceManager.GetString("UserNameAlreadyExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ViewFilterForThisPriorityExists() As String
            Get
                Return ResourceManager.GetString("ViewFilterForThisPriorityExists", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitAttendeesMissing() As String
            Get
                Return ResourceManager.GetString("VisitAttendeesMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitDepatureTimeMustComeAfterArrival() As String
            Get
                Return ResourceManager.GetString("VisitDepatureTimeMustComeAfterArrival", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitEmailSubject() As String
            Get
                Return ResourceManager.GetString("VisitEmailSubject", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WebClientOutOfDate() As String
            Get
                Return ResourceManager.GetString("WebClientOutOfDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property YouCannotRemoveYourOwnViewOrEditUsersPermission() As String
            Get
                Return ResourceManager.GetString("YouCannotRemoveYourOwnViewOrEditUsersPermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ZACInUse() As String
            Get
                Return ResourceManager.GetString("ZACInUse", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
