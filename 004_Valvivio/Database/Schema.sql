-- Database schema of the BaseClassLibrary data access layer (Valvivio.DAL).
--
-- Tables, views, table types, the one scalar function and the stored procedures that the DAL
-- names, with the columns, parameters and keys its SELECTs, its CreateParameter calls and its
-- DataRow reads imply. Run it once on an empty database; batches are separated by GO.
--
-- Conventions the callers rely on:
--  * IDs are uniqueidentifier values made by the client. Alarm.TransNumber,
--    TransactionDevice.TransactionDeviceID and TransactionRequest.TransactionRequestID are the
--    identity columns.
--  * Every table the client edits through a data adapter has a RowVersion column. Insert<Table>
--    returns the new row's RowVersion. Update<Table> finds the row by its original key and, where
--    the caller passes @Original_RowVersion, only while that still matches; it then returns the
--    new RowVersion. A row changed elsewhere since it was loaded so affects no rows, and the
--    adapter reports a concurrency error.
--  * sp_delete<Entity> marks rows with a Deleted column as deleted and removes their links;
--    rows without one are removed.

-- Table types

CREATE TYPE [CustomIDsTable] AS TABLE (
    [CustomID] nvarchar(255) NULL
)
GO

CREATE TYPE [NamesTable] AS TABLE (
    [Name] nvarchar(255) NULL
)
GO

-- The import procedures take one table each; the columns follow ImportPeople's DataTables.
CREATE TYPE [PersonSettingsBySiteImportTable] AS TABLE (
    [Person_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL
)
GO

CREATE TYPE [PersonOptionalFieldsImportTable] AS TABLE (
    [ID] uniqueidentifier NOT NULL,
    [Person_ID] uniqueidentifier NOT NULL,
    [OptionalField_ID] uniqueidentifier NOT NULL,
    [Value] nvarchar(100) NULL
)
GO

CREATE TYPE [SystemTransactionImportTable] AS TABLE (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [TransactionDate] datetime NULL,
    [Type] int NULL,
    [ValvivioPrincipal_ID] uniqueidentifier NULL,
    [Workstation] nvarchar(255) NULL,
    [DescriptionFormat] nvarchar(max) NULL,
    [ObjectType] nvarchar(255) NULL,
    [ObjectString] nvarchar(255) NULL
)
GO

CREATE TYPE [SystemTransactionItemsImportTable] AS TABLE (
    [SystemTransaction_ID] uniqueidentifier NOT NULL,
    [Type] nvarchar(255) NULL,
    [ObjectID] uniqueidentifier NULL,
    [ListPosition] int NULL
)
GO

CREATE TYPE [CredentialSettingsBySiteImportTable] AS TABLE (
    [Credential_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [IsTemporary] bit NULL,
    [LimitedUses] int NULL,
    [OriginalLimitedUses] int NULL,
    [ValidFrom] datetime NULL,
    [ValidTo] datetime NULL
)
GO

CREATE TYPE [CredentialSiteGroupsImportTable] AS TABLE (
    [Credential_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL
)
GO

CREATE TYPE [ServerPackageImportTable] AS TABLE (
    [Site_ID] uniqueidentifier NOT NULL
)
GO

-- Tables

CREATE TABLE [ACU] (
    [Panel_ID] uniqueidentifier NOT NULL,
    [PowerFailureOutput_ID] uniqueidentifier NULL,
    [InvalidCredentialOutput_ID] uniqueidentifier NULL,
    [KeypadDuressOutput_ID] uniqueidentifier NULL,
    [TamperOutput_ID] uniqueidentifier NULL,
    [PowerFailureDelay] int NULL,
    [GlobalIODoorHeldOpen] bit NULL DEFAULT 0,
    [GlobalIODoorAlarmTripped] bit NULL DEFAULT 0,
    [AntiPassback_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ACU] PRIMARY KEY ([Panel_ID])
)
GO

CREATE TABLE [ADAgent] (
    [ID] uniqueidentifier NOT NULL,
    [CredentialType] int NULL,
    [CredentialProperty] nvarchar(50) NULL,
    [OnCredentialChange] int NULL,
    [SiteProperty] nvarchar(50) NULL,
    [SyncGroup] nvarchar(50) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ADAgent] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Alarm] (
    [ID] uniqueidentifier NOT NULL,
    [TransNumber] bigint IDENTITY(1,1) NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Panel_ID] uniqueidentifier NULL,
    [TransType] int NULL,
    [DateTime] datetime NULL,
    [Status] nvarchar(1) NULL,
    [OperatorDone] nvarchar(50) NULL,
    [DateTimeDone] datetime NULL,
    [DeviceType] int NULL,
    [AccessType_ID] uniqueidentifier NULL,
    [Person_ID] uniqueidentifier NULL,
    [Credential_ID] uniqueidentifier NULL,
    [Direction] int NULL,
    [Location] nvarchar(50) NULL,
    [Type] int NULL,
    [Credential_Number] nvarchar(50) NULL,
    [GivenName] nvarchar(50) NULL,
    [Surname] nvarchar(50) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Alarm] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [AlarmWatch] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Delay] int NULL,
    [Direction] int NULL,
    [ActiveOnly] bit NULL DEFAULT 0,
    [NotUsedReader] bit NULL DEFAULT 0,
    [IncludeReportSettings] bit NULL DEFAULT 0,
    [Email] nvarchar(max) NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Input_ID] uniqueidentifier NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AlarmWatch] PRIMARY KEY ([Site_ID])
)
GO

CREATE TABLE [AlarmWatchReaders] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AlarmWatchReaders] PRIMARY KEY ([Site_ID], [Reader_ID])
)
GO

CREATE TABLE [AlarmWatchRun] (
    [Site_ID] uniqueidentifier NOT NULL,
    [TransDateTime] datetime NULL,
    [TimesRun] int NULL,
    CONSTRAINT [PK_AlarmWatchRun] PRIMARY KEY ([Site_ID])
)
GO

CREATE TABLE [AntiPassback] (
    [ID] uniqueidentifier NOT NULL,
    [AntiPassbackMode] int NULL,
    [AntiPassbackTimedMinutes] int NULL,
    [AntiPassbackGlobalExecutive] bit NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AntiPassback] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [AntiPassbackGroups] (
    [AntiPassback_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AntiPassbackGroups] PRIMARY KEY ([AntiPassback_ID], [Group_ID])
)
GO

CREATE TABLE [ApplicationContact] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Address] nvarchar(50) NULL,
    [City] nvarchar(50) NULL,
    [Province] nvarchar(50) NULL,
    [PostalCode] nvarchar(50) NULL,
    [Country] nvarchar(50) NULL,
    [ContactName] nvarchar(50) NULL,
    [Telephone] nvarchar(50) NULL,
    [Email] nvarchar(255) NULL,
    [Fax] nvarchar(50) NULL,
    [WebSite] nvarchar(50) NULL,
    [IsRegistered] bit NULL DEFAULT 0,
    [ValvivioDealerID] int NULL,
    [ValvivioClientID] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [ContactType] int NULL,
    [SecurityLevel] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ApplicationContact] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ApplicationSettings] (
    [ID] uniqueidentifier NOT NULL,
    [AutoClearDays] int NULL,
    [AutoClearAll] bit NULL DEFAULT 0,
    [EnforcePeopleSiteEnrollment] bit NULL DEFAULT 0,
    [AutoDeleteOnExpiry] int NULL,
    [AllowedLoginAttempts] int NULL,
    [PasswordExpiration] int NULL,
    [MiddleNameEnabled] bit NULL DEFAULT 0,
    [SiteNotesEnabled] bit NULL DEFAULT 0,
    [DuplicatePINSEnabled] bit NULL DEFAULT 0,
    [AutoGeneratePIN] bit NULL DEFAULT 0,
    [LargeCardMode] bit NULL DEFAULT 0,
    [ReducePhotosToSize] int NULL,
    [ReducePhotosOverSize] int NULL,
    [CustomSiteIdentifier] nvarchar(50) NULL,
    [CustomPersonIdentifier] nvarchar(50) NULL,
    [CorporateID] nvarchar(50) NULL,
    [CustomSiteIdentifierEnabled] bit NULL DEFAULT 0,
    [CustomSiteIdentifierRequired] bit NULL DEFAULT 0,
    [CustomSiteIdentifierDisplayInObjectName] bit NULL DEFAULT 0,
    [CustomSiteIdentifierName] nvarchar(50) NULL,
    [CustomSiteIdentifierInputMask] nvarchar(50) NULL,
    [CustomPersonIdentifierEnabled] bit NULL DEFAULT 0,
    [CustomPersonIdentifierRequired] bit NULL DEFAULT 0,
    [CustomPersonIdentifierDisplayInObjectName] bit NULL DEFAULT 0,
    [CustomPersonIdentifierName] nvarchar(50) NULL,
    [CustomPersonIdentifierInputMask] nvarchar(50) NULL,
    [LoggingLevel] int NULL,
    [RSAKey] nvarchar(max) NULL,
    [ForcedWorkingSites] bit NULL DEFAULT 0,
    [CMACFeaturesEnabled] bit NULL DEFAULT 0,
    [MIVORAFeaturesEnabled] bit NULL DEFAULT 0,
    [SymelorIntegratedMode] bit NULL DEFAULT 0,
    [KabaIntegratedMode] bit NULL DEFAULT 0,
    [KONEVisible] bit NULL DEFAULT 0,
    [EPlexVisible] bit NULL DEFAULT 0,
    [CustomLogo] varbinary(max) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ApplicationSettings] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [AuxiliaryOutput] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [OffName] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AuxiliaryOutput] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [AvailableLicenses] (
    [ID] uniqueidentifier NOT NULL,
    [License_ID] uniqueidentifier NULL,
    [LicenseType] int NULL,
    [Owner_ID] uniqueidentifier NULL,
    [WorkStation] nvarchar(255) NULL,
    [SoftwareName] nvarchar(50) NULL,
    [DateAssigned] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_AvailableLicenses] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Bank] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Bank] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [BankFloors] (
    [Bank_ID] uniqueidentifier NOT NULL,
    [Floor_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_BankFloors] PRIMARY KEY ([Bank_ID], [Floor_ID])
)
GO

CREATE TABLE [Camera] (
    [ID] uniqueidentifier NOT NULL,
    [VideoDevice_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(50) NULL,
    [Type] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Camera] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [CommandAction] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [DuringTimeZone] bit NULL DEFAULT 0,
    [Command] nvarchar(255) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_CommandAction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [CommunicationServers] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [ListenPort] int NULL,
    [EncryptionLength] int NULL,
    [EncryptionKey] nvarchar(64) NULL,
    [OutputFilePath] nvarchar(255) NULL,
    [UDPRemoteHost] nvarchar(50) NULL,
    [UDPRemotePort] int NULL,
    [UDPLocalHost] nvarchar(50) NULL,
    [UDPLocalPort] int NULL,
    [KONEPrimaryHost] nvarchar(50) NULL,
    [KONEPrimaryPort] int NULL,
    [KONEBackupHost] nvarchar(50) NULL,
    [KONEBackupPort] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_CommunicationServers] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Contact] (
    [ID] uniqueidentifier NOT NULL,
    [Person_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Contact] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ContactOptionalFields] (
    [Contact_ID] uniqueidentifier NOT NULL,
    [OptionalField_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ContactOptionalFields] PRIMARY KEY ([Contact_ID], [OptionalField_ID])
)
GO

CREATE TABLE [Credential] (
    [ID] uniqueidentifier NOT NULL,
    [Number] nvarchar(50) NULL,
    [HexNumber] nvarchar(50) NULL,
    [EPlexHexNumber] nvarchar(16) NULL,
    [PIN] int NULL,
    [Type] int NULL,
    [Name] nvarchar(16) NULL,
    [RegistrationKey] nvarchar(50) NULL,
    [IsActive] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Credential] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [CredentialSettingsBySite] (
    [Credential_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [IsTemporary] bit NULL DEFAULT 0,
    [LimitedUses] int NULL,
    [OriginalLimitedUses] int NULL,
    [ValidFrom] datetime NULL,
    [ValidTo] datetime NULL,
    [TemporaryGroup_ID] uniqueidentifier NULL,
    [CredentialNumber] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_CredentialSettingsBySite] PRIMARY KEY ([Credential_ID], [Site_ID])
)
GO

CREATE TABLE [CredentialSiteGroups] (
    [Credential_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_CredentialSiteGroups] PRIMARY KEY ([Credential_ID], [Site_ID], [Group_ID])
)
GO

CREATE TABLE [CustomTransactionName] (
    [TransactionType] int NOT NULL,
    [DeviceType] int NOT NULL,
    [Name] nvarchar(50) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_CustomTransactionName] PRIMARY KEY ([TransactionType], [DeviceType])
)
GO

CREATE TABLE [DatabaseVersion] (
    [Version] nvarchar(50) NULL
)
GO

CREATE TABLE [DefaultDeviceImage] (
    [ID] uniqueidentifier NOT NULL,
    [Type] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DefaultDeviceImage] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [DeviceStatus] (
    [Device_ID] uniqueidentifier NOT NULL,
    [Status] int NULL,
    [TroubleStatus] int NULL,
    [ArmedStatus] int NULL,
    [ArmedStatusReason] int NULL,
    [DefaultArmedStatus] int NULL,
    [ArmedStatusUpdateOn] datetime NULL,
    [ArmedStatusUpdateBy] uniqueidentifier NULL,
    [BatteryStatus] int NULL,
    [SignalStrength] int NULL,
    [LockDownStatus] int NULL,
    [NetworkStatus] int NULL,
    [CommsErrorCount] int NULL,
    [LastPolled] datetime NULL,
    [TimedUnlock] datetime NULL,
    [Dirty] bit NULL DEFAULT 0,
    [InService] bit NULL DEFAULT 0,
    [MUExpectedSyncTime] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DeviceStatus] PRIMARY KEY ([Device_ID])
)
GO

CREATE TABLE [DeviceStatusImage] (
    [ID] uniqueidentifier NOT NULL,
    [Status] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DeviceStatusImage] PRIMARY KEY ([ID])
)
GO

-- A device's event is assigned to a setting once: DAL.DeviceTransaction finds its rows by this key.
CREATE TABLE [DeviceTransaction] (
    [ID] uniqueidentifier NOT NULL,
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [Device_ID] uniqueidentifier NOT NULL,
    [DeviceType] int NULL,
    [Parent_ID] uniqueidentifier NULL,
    [TransactionType] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DeviceTransaction] PRIMARY KEY ([TransactionSettings_ID], [Device_ID], [TransactionType]),
    CONSTRAINT [UQ_DeviceTransaction_ID] UNIQUE ([ID])
)
GO

CREATE TABLE [Door] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [AccessibilityDoorHeldOpenTime] int NULL,
    [AccessibilityRelayUnlockTime] int NULL,
    [DoorHeldOpenOutput_ID] uniqueidentifier NULL,
    [DoorHeldOpenTime] int NULL,
    [ForcedEntryOutput_ID] uniqueidentifier NULL,
    [OperationMode] int NULL,
    [RelayUnlockTime] int NULL,
    [DualCustodyTimeZone_ID] uniqueidentifier NULL,
    [DualCustodyTimeOut] int NULL,
    [DualCustodyOnMode] int NULL,
    [DualCustodyOffMode] int NULL,
    [ShuntOnly] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Door] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [DoorGroup] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DoorGroup] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [DoorGroupAccessLevel] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DoorGroupAccessLevel] PRIMARY KEY ([Site_ID], [Group_ID], [Reader_ID])
)
GO

CREATE TABLE [DoorGroupSchedules] (
    [DoorGroup_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NOT NULL,
    [TimeZoneOnMode] int NULL,
    [PassageMode] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DoorGroupSchedules] PRIMARY KEY ([DoorGroup_ID], [TimeZone_ID])
)
GO

CREATE TABLE [DoorReaders] (
    [Door_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DoorReaders] PRIMARY KEY ([Door_ID], [Reader_ID])
)
GO

CREATE TABLE [DualCustodyGroups] (
    [Door_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [Type] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_DualCustodyGroups] PRIMARY KEY ([Door_ID], [Group_ID], [Type])
)
GO

CREATE TABLE [ECU] (
    [Panel_ID] uniqueidentifier NOT NULL,
    [Bank_ID] uniqueidentifier NULL,
    [FloorSelectionTime] int NULL,
    [TelephoneSelectionTime] int NULL,
    [SubType] int NULL,
    [Kiosk] int NULL,
    [Floor_Number] int NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ECU] PRIMARY KEY ([Panel_ID])
)
GO

CREATE TABLE [ElevatorGroupAccessLevel] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [Floor_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ElevatorGroupAccessLevel] PRIMARY KEY ([Site_ID], [Group_ID], [Floor_ID])
)
GO

CREATE TABLE [EmailAction] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [DuringTimeZone] bit NULL DEFAULT 0,
    [Email] nvarchar(max) NULL,
    [SendPicture] bit NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EmailAction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [EmailActionPeople] (
    [EmailAction_ID] uniqueidentifier NOT NULL,
    [Person_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EmailActionPeople] PRIMARY KEY ([EmailAction_ID], [Person_ID])
)
GO

CREATE TABLE [EmergencyContact] (
    [ID] uniqueidentifier NOT NULL,
    [ResponseInstruction_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Details] nvarchar(255) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EmergencyContact] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [EPlexDoor] (
    [ID] uniqueidentifier NOT NULL,
    [DoorGroup_ID] uniqueidentifier NULL,
    [Gateway_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [LockModel] int NULL,
    [IsWireless] bit NULL DEFAULT 0,
    [UnlockTime] int NULL,
    [DoorHeldOpenTime] int NULL,
    [BuzzerVolume] int NULL,
    [TamperCount] int NULL,
    [ShuntTimer] int NULL,
    [ManualPassageDuration] int NULL,
    [FunctionType] int NULL,
    [ZAC] int NULL,
    [MACAddress] nvarchar(50) NULL,
    [AVRBootVersion] nvarchar(10) NULL,
    [AVRVersion] nvarchar(10) NULL,
    [EmberVersion] nvarchar(10) NULL,
    [FirmwareVersion] nvarchar(10) NULL,
    [BootVersion] nvarchar(10) NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [P3Capability] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [DHSPDevID] int NULL,
    [Number] int NULL,
    [Device_ID] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EPlexDoor] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [EPlexGroupAccessLevel] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [EPlexDoor_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EPlexGroupAccessLevel] PRIMARY KEY ([Site_ID], [Group_ID], [EPlexDoor_ID])
)
GO

CREATE TABLE [EPlexPresent3Groups] (
    [Door_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EPlexPresent3Groups] PRIMARY KEY ([Door_ID], [Group_ID])
)
GO

CREATE TABLE [Escalation] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [DuringTimeZone] bit NULL DEFAULT 0,
    [AuxiliaryOutputTime] int NULL,
    [EmailTime] int NULL,
    [Email] nvarchar(max) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Escalation] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [EscalationOutputs] (
    [Escalation_ID] uniqueidentifier NOT NULL,
    [AuxiliaryOutput_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EscalationOutputs] PRIMARY KEY ([Escalation_ID], [AuxiliaryOutput_ID])
)
GO

CREATE TABLE [EscalationStatus] (
    [Escalation_ID] uniqueidentifier NOT NULL,
    [AuxiliaryOutputLastSend] datetime NULL,
    [EmailLastSend] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_EscalationStatus] PRIMARY KEY ([Escalation_ID])
)
GO

CREATE TABLE [FailedLoginAttempts] (
    [UserName] nvarchar(50) NOT NULL,
    [Workstation] nvarchar(255) NULL,
    [SoftwareName] nvarchar(50) NULL,
    [NumberOfAttempts] int NULL,
    [LastLockedOut] datetime NULL,
    CONSTRAINT [PK_FailedLoginAttempts] PRIMARY KEY ([UserName])
)
GO

CREATE TABLE [FirstPersonIn] (
    [TimeZone_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_FirstPersonIn] PRIMARY KEY ([TimeZone_ID], [Reader_ID])
)
GO

CREATE TABLE [Floor] (
    [ID] uniqueidentifier NOT NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [PhysicalFloorNumber] int NULL,
    [DestinationFrontOnMode] bit NULL DEFAULT 0,
    [DestinationRearOnMode] bit NULL DEFAULT 0,
    [DestinationFrontOffMode] bit NULL DEFAULT 0,
    [DestinationRearOffMode] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Floor] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Gateway] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [MACAddress] nvarchar(50) NULL,
    [Channels] int NULL,
    [IsGateway] bit NULL DEFAULT 0,
    [ServerName] nvarchar(50) NULL,
    [ServerIP] nvarchar(50) NULL,
    [ConnectionType] int NULL,
    [DHCP] bit NULL DEFAULT 0,
    [IPAddress] nvarchar(50) NULL,
    [SubnetMask] nvarchar(50) NULL,
    [DNSServer] nvarchar(50) NULL,
    [DefaultGateway] nvarchar(50) NULL,
    [AVRBootVersion] nvarchar(10) NULL,
    [AVRVersion] nvarchar(10) NULL,
    [EmberVersion] nvarchar(10) NULL,
    [ControllerVersion] nvarchar(10) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Number] int NULL,
    [ParentNumber] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Gateway] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Group] (
    [ID] uniqueidentifier NOT NULL,
    [Number] int NULL,
    [IsVisitor] bit NULL DEFAULT 0,
    [Name] nvarchar(50) NULL,
    [Active] bit NULL DEFAULT 0,
    [IsEPlex] bit NULL DEFAULT 0,
    [IntrusionUserNumber] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Group] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Holiday] (
    [ID] uniqueidentifier NOT NULL,
    [IsMaster] bit NULL DEFAULT 0,
    [Name] nvarchar(50) NULL,
    [HolidayDate] datetime NULL,
    [RecurrenceMode] int NULL,
    [RecurrenceMonth] int NULL,
    [RecurrenceWeek] int NULL,
    [RecurrenceDay] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Holiday] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ImageLookup] (
    [ObjectID] uniqueidentifier NOT NULL,
    [ValvivioImage_ID] uniqueidentifier NOT NULL,
    [Default] bit NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ImageLookup] PRIMARY KEY ([ObjectID], [ValvivioImage_ID])
)
GO

CREATE TABLE [Input] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [Mode] int NULL,
    [AssignedOutput_ID] uniqueidentifier NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Input] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IntrusionArea] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [IsActive] bit NULL DEFAULT 0,
    [Location] nvarchar(255) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IntrusionArea] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IntrusionPartition] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IntrusionPartition] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IntrusionUser] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Number] int NULL,
    [PIN] int NULL,
    [Description] nvarchar(255) NULL,
    [IsActive] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IntrusionUser] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IntrusionZone] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [IsActive] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IntrusionZone] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IOCB] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [Timer] int NULL,
    [Type] int NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IOCB] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IOCBRule] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [PrimaryInput_ID] uniqueidentifier NULL,
    [InputOperator] int NULL,
    [SecondaryInput_ID] uniqueidentifier NULL,
    [Output_ID] uniqueidentifier NULL,
    [Mode] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IOCBRule] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [IORule] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Input_ID] uniqueidentifier NULL,
    [Output_ID] uniqueidentifier NULL,
    [OutputPanel_ID] uniqueidentifier NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_IORule] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [License] (
    [ID] uniqueidentifier NOT NULL,
    [LicenseValue] nvarchar(50) NULL,
    [IsRegistered] bit NULL DEFAULT 0,
    [LicenseType] int NULL,
    [SecurityLevel] int NULL,
    [DateCreated] datetime NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_License] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [LoggingFilter] (
    [ID] uniqueidentifier NOT NULL,
    [TransactionSettings_ID] uniqueidentifier NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_LoggingFilter] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [LoggingReason] (
    [ID] uniqueidentifier NOT NULL,
    [Reason] nvarchar(50) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_LoggingReason] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [LoggingSettings] (
    [ID] uniqueidentifier NOT NULL,
    [LoggingReason_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_LoggingSettings] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [MapAction] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_MapAction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [KONEGlobalMask] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [Type] int NOT NULL,
    [FloorNumber] int NOT NULL,
    [State] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_KONEGlobalMask] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [KONEMask] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NOT NULL,
    [FloorNumber] int NOT NULL,
    [State] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_KONEMask] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [MemoryViewer] (
    [ID] uniqueidentifier NOT NULL,
    [Principal_ID] uniqueidentifier NULL,
    [MemLoc] int NULL,
    [Answer] varbinary(16) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_MemoryViewer] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [OptionalField] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Type] nvarchar(50) NULL,
    [IsGlobal] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_OptionalField] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Panel] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Type] int NULL,
    [Name] nvarchar(50) NULL,
    [Number] int NULL,
    [Location] nvarchar(255) NULL,
    [FirmwareVersion] nvarchar(10) NULL,
    [OldPassword] nvarchar(8) NULL,
    [Password] nvarchar(8) NULL,
    [RegionalTimeZone] nvarchar(50) NULL,
    [SerialNumber] nvarchar(50) NULL,
    [CommsType] int NULL,
    [CommsBaudRate] int NULL,
    [CommsFailoverIPAddress] nvarchar(50) NULL,
    [CommsIPAddress] nvarchar(50) NULL,
    [CommsLocation] uniqueidentifier NULL,
    [CommsMasterPanel_ID] uniqueidentifier NULL,
    [CommsPort] int NULL,
    [CommsReceiverIPAddress] nvarchar(50) NULL,
    [AccountNumber] int NULL,
    [ReaderJumpers] int NULL,
    [IOCBComms] bit NULL DEFAULT 0,
    [CardCountdown] bit NULL DEFAULT 0,
    [LockdownLED] bit NULL DEFAULT 0,
    [ReaderLED] bit NULL DEFAULT 0,
    [ExtendedEntryRelay] bit NULL DEFAULT 0,
    [CardLockoutSkip] bit NULL DEFAULT 0,
    [SupervisionMode] int NULL,
    [ExtendedMemory] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Panel] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [PanelJumperSettings] (
    [Panel_ID] uniqueidentifier NOT NULL,
    [J16] nvarchar(50) NULL,
    [J18] nvarchar(50) NULL,
    [J3] nvarchar(50) NULL,
    [IOCBTest] nvarchar(50) NULL,
    [DIPSwitch] bit NULL DEFAULT 0,
    [PanelTime] datetime NULL,
    [LastUpdate] datetime NULL,
    [ModelType] int NULL,
    [PCBBoardID] nvarchar(50) NULL,
    [PCBBoardRevision] nvarchar(50) NULL,
    [FPGACodeRevision] nvarchar(50) NULL,
    [Master] nvarchar(50) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PanelJumperSettings] PRIMARY KEY ([Panel_ID])
)
GO

CREATE TABLE [PeopleByVisit] (
    [Visit_ID] uniqueidentifier NOT NULL,
    [Person_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PeopleByVisit] PRIMARY KEY ([Visit_ID], [Person_ID])
)
GO

CREATE TABLE [Person] (
    [ID] uniqueidentifier NOT NULL,
    [GivenName] nvarchar(50) NULL,
    [MiddleName] nvarchar(50) NULL,
    [Surname] nvarchar(50) NULL,
    [PersonType_ID] uniqueidentifier NULL,
    [Accessibility] bit NULL DEFAULT 0,
    [IsActive] bit NULL DEFAULT 0,
    [Comment] varbinary(max) NULL,
    [Email] nvarchar(255) NULL,
    [SID] nvarchar(50) NULL,
    [ADLinked] bit NULL DEFAULT 0,
    [CustomID] nvarchar(255) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Person] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [PersonCredentials] (
    [Person_ID] uniqueidentifier NOT NULL,
    [Credential_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PersonCredentials] PRIMARY KEY ([Person_ID], [Credential_ID])
)
GO

CREATE TABLE [PersonCredentialsHistory] (
    [Person_ID] uniqueidentifier NOT NULL,
    [Credential_ID] uniqueidentifier NOT NULL,
    [Assigned] datetime NOT NULL,
    [Removed] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PersonCredentialsHistory] PRIMARY KEY ([Person_ID], [Credential_ID], [Assigned])
)
GO

CREATE TABLE [PersonLastSeen] (
    [Person_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NULL,
    [LastSeen] datetime NULL,
    CONSTRAINT [PK_PersonLastSeen] PRIMARY KEY ([Person_ID], [Site_ID])
)
GO

CREATE TABLE [PersonOptionalFields] (
    [ID] uniqueidentifier NOT NULL,
    [Person_ID] uniqueidentifier NULL,
    [OptionalField_ID] uniqueidentifier NULL,
    [Site_ID] uniqueidentifier NULL,
    [Value] nvarchar(100) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PersonOptionalFields] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [PersonSettingsBySite] (
    [Person_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [IntrusionUserNumber] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PersonSettingsBySite] PRIMARY KEY ([Person_ID], [Site_ID])
)
GO

CREATE TABLE [PersonType] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [IsVisitor] bit NULL DEFAULT 0,
    [EPlexPersonType] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_PersonType] PRIMARY KEY ([ID])
)
GO

-- A site's priorities and sounds, which its view filters give to the events they show.
CREATE TABLE [Priority] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Number] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Priority] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Present3] (
    [ID] uniqueidentifier NOT NULL,
    [Mode] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Present3] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Present3Groups] (
    [Present3_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [Type] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Present3Groups] PRIMARY KEY ([Present3_ID], [Group_ID], [Type])
)
GO

CREATE TABLE [Present3IntrusionPartitions] (
    [Present3_ID] uniqueidentifier NOT NULL,
    [IntrusionPartition_ID] uniqueidentifier NOT NULL,
    [IntrusionPanel_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Present3IntrusionPartitions] PRIMARY KEY ([Present3_ID], [IntrusionPartition_ID])
)
GO

CREATE TABLE [Present3TimeZones] (
    [Present3_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Present3TimeZones] PRIMARY KEY ([Present3_ID], [TimeZone_ID])
)
GO

CREATE TABLE [Reader] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Number] int NULL,
    [Name] nvarchar(50) NULL,
    [Location] nvarchar(255) NULL,
    [Direction] int NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [Present3_ID] uniqueidentifier NULL,
    [AntiPassback] bit NULL DEFAULT 0,
    [RTE] bit NULL DEFAULT 0,
    [TimeZoneOnMode] int NULL,
    [TimeZoneOffMode] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Reader] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ReaderDiag] (
    [ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Date] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ReaderDiag] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ResponseInstruction] (
    [ID] uniqueidentifier NOT NULL,
    [TransactionSettings_ID] uniqueidentifier NULL,
    [Instruction] nvarchar(max) NULL,
    [Location] nvarchar(255) NULL,
    [Map_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ResponseInstruction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ResponseInstructionContacts] (
    [ResponseInstruction_ID] uniqueidentifier NOT NULL,
    [Contact_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ResponseInstructionContacts] PRIMARY KEY ([ResponseInstruction_ID], [Contact_ID])
)
GO

CREATE TABLE [Schedule] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [MondayStart] datetime NULL,
    [MondayStop] datetime NULL,
    [TuesdayStart] datetime NULL,
    [TuesdayStop] datetime NULL,
    [WednesdayStart] datetime NULL,
    [WednesdayStop] datetime NULL,
    [ThursdayStart] datetime NULL,
    [ThursdayStop] datetime NULL,
    [FridayStart] datetime NULL,
    [FridayStop] datetime NULL,
    [SaturdayStart] datetime NULL,
    [SaturdayStop] datetime NULL,
    [SundayStart] datetime NULL,
    [SundayStop] datetime NULL,
    [Holiday1Start] datetime NULL,
    [Holiday1Stop] datetime NULL,
    [Holiday2Start] datetime NULL,
    [Holiday2Stop] datetime NULL,
    [Holiday3Start] datetime NULL,
    [Holiday3Stop] datetime NULL,
    [IsDefaultOffSchedule] bit NULL DEFAULT 0,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Schedule] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ScheduledTask] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Type] int NULL,
    [RunTime] int NULL,
    [RunDays] int NULL,
    [Email] nvarchar(max) NULL,
    [TransactionReport_ID] uniqueidentifier NULL,
    [ReportFormat] int NULL,
    [DeleteDays] int NULL,
    [PurgeEventsDays] int NULL,
    [PurgeLogsDays] int NULL,
    [PurgeVisitsDays] int NULL,
    [CompressDatabase] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ScheduledTask] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ScheduledTaskLastRun] (
    [ScheduledTask_ID] uniqueidentifier NOT NULL,
    [LastRun] datetime NULL,
    [RunStatus] int NULL,
    CONSTRAINT [PK_ScheduledTaskLastRun] PRIMARY KEY ([ScheduledTask_ID])
)
GO

CREATE TABLE [ScheduledTaskRunning] (
    [ID] int NOT NULL,
    [LastPulse] datetime NULL,
    CONSTRAINT [PK_ScheduledTaskRunning] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ServerPackage] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Panel_ID] uniqueidentifier NULL,
    [Type] int NULL,
    [AccessType_ID] uniqueidentifier NULL,
    [Status] int NULL,
    [DateCreated] datetime NULL,
    [DateCompleted] datetime NULL,
    [Package] nvarchar(4000) NULL,
    [RequestedAction] int NULL,
    [PackageError] nvarchar(255) NULL,
    [MemoryLocation] nvarchar(40) NULL,
    [MemoryBank] int NULL,
    [Answer] nvarchar(500) NULL,
    [MemoryAmount] int NULL,
    [Priority] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ServerPackage] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Site] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(100) NULL,
    [Description] nvarchar(255) NULL,
    [PollingSuspended] bit NULL DEFAULT 0,
    [AutoUpdate] bit NULL DEFAULT 0,
    [DefaultTimeZone_ID] uniqueidentifier NULL,
    [ADAgent] bit NULL DEFAULT 0,
    [ExtendedMemory] bit NULL DEFAULT 0,
    [ResetAntiPassbackTime] int NULL,
    [EPlexMasterPIN] int NULL,
    [SiteCode] nvarchar(50) NULL,
    [CardNumber] nvarchar(50) NULL,
    [EPlexHexNumber] nvarchar(50) NULL,
    [CustomID] nvarchar(255) NULL,
    [SiteNotes] nvarchar(500) NULL,
    [DefaultCredentialType] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [Number] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Site] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [SiteGroups] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Group_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SiteGroups] PRIMARY KEY ([Site_ID], [Group_ID])
)
GO

CREATE TABLE [SiteHolidays] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Holiday_ID] uniqueidentifier NOT NULL,
    [HolidayType] int NULL,
    [IncludeInEPlex] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SiteHolidays] PRIMARY KEY ([Site_ID], [Holiday_ID])
)
GO

CREATE TABLE [SiteOptionalFields] (
    [Site_ID] uniqueidentifier NOT NULL,
    [OptionalField_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SiteOptionalFields] PRIMARY KEY ([Site_ID], [OptionalField_ID])
)
GO

CREATE TABLE [SiteTimeZones] (
    [Site_ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NOT NULL,
    [TimeZoneNumber] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SiteTimeZones] PRIMARY KEY ([Site_ID], [TimeZone_ID])
)
GO

CREATE TABLE [SiteVideoDevices] (
    [Site_ID] uniqueidentifier NOT NULL,
    [VideoDevice_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SiteVideoDevices] PRIMARY KEY ([Site_ID], [VideoDevice_ID])
)
GO

CREATE TABLE [SMTP] (
    [ID] uniqueidentifier NOT NULL,
    [Host] nvarchar(50) NULL,
    [From] nvarchar(255) NULL,
    [MailUser] nvarchar(50) NULL,
    [Password] nvarchar(50) NULL,
    [TimeOut] int NULL,
    [AuthenticationType] int NULL,
    [Port] int NULL,
    [EnableSSL] bit NULL DEFAULT 0,
    [UseNonDefaultCredentials] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_SMTP] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [Sound] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Contents] varbinary(max) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Sound] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [SoftwareConnections] (
    [PrincipalID] uniqueidentifier NOT NULL,
    [MachineName] nvarchar(50) NOT NULL,
    [PrincipalName] nvarchar(255) NULL,
    [LastSeen] datetime NULL,
    [LastLogIn] datetime NULL,
    [SoftwareVersion] nvarchar(50) NULL,
    [SoftwareName] nvarchar(50) NOT NULL,
    CONSTRAINT [PK_SoftwareConnections] PRIMARY KEY ([PrincipalID], [MachineName], [SoftwareName])
)
GO

CREATE TABLE [SystemTransaction] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [TransactionDate] datetime NULL,
    [Type] int NULL,
    [ValvivioPrincipal_ID] uniqueidentifier NULL,
    [Workstation] nvarchar(255) NULL,
    [DescriptionFormat] nvarchar(max) NULL,
    [ObjectType] nvarchar(255) NULL,
    [ObjectString] nvarchar(255) NULL,
    CONSTRAINT [PK_SystemTransaction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [SystemTransactionItems] (
    [SystemTransaction_ID] uniqueidentifier NULL,
    [ObjectID] uniqueidentifier NULL,
    [Type] nvarchar(255) NULL,
    [ListPosition] int NULL
)
GO

CREATE TABLE [Template] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Contents] varbinary(max) NULL,
    [Height] decimal(18,4) NULL,
    [Width] decimal(18,4) NULL,
    [CardTemplateType] int NULL,
    [BackgroundImage] uniqueidentifier NULL,
    [ResizeDynamicContentToFit] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Template] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TimeZone] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Type] int NULL,
    [GlobalMessage] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TimeZone] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TimeZoneStatus] (
    [TimeZone_ID] uniqueidentifier NOT NULL,
    [Panel_ID] uniqueidentifier NOT NULL,
    [Status] bit NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TimeZoneStatus] PRIMARY KEY ([TimeZone_ID], [Panel_ID])
)
GO

CREATE TABLE [TotalPeopleByHourReport] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Active] bit NULL DEFAULT 0,
    [Email] nvarchar(max) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TotalPeopleByHourReport] PRIMARY KEY ([Site_ID])
)
GO

CREATE TABLE [TotalPeopleByHourReportReaders] (
    [Site_ID] uniqueidentifier NOT NULL,
    [Reader_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TotalPeopleByHourReportReaders] PRIMARY KEY ([Site_ID], [Reader_ID])
)
GO

CREATE TABLE [TransactionDevice] (
    [TransactionDeviceID] int IDENTITY(1,1) NOT NULL,
    [TransactionRequestID] int NULL,
    [HubID] int NULL,
    [DeviceID] int NULL,
    [TRANSACTIONSTATUSID] int NULL,
    [TransactionDateTime] datetime NULL,
    [ResponseDateTime] datetime NULL,
    [ReceiveProgress] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionDevice] PRIMARY KEY ([TransactionDeviceID])
)
GO

-- A stored transaction report: its period and layout options; its filters are the
-- TransactionReportFilter rows.
CREATE TABLE [TransactionReport] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [FromDate] datetime NULL,
    [ToDate] datetime NULL,
    [IncludeGraph] bit NULL DEFAULT 0,
    [IncludeReportSettings] bit NULL DEFAULT 0,
    [PrintMiddleName] bit NULL DEFAULT 0,
    [IncludeCategory] bit NULL DEFAULT 0,
    [SelectedTimeOnly] bit NULL DEFAULT 0,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionReport] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TransactionReportFilter] (
    [ID] uniqueidentifier NOT NULL,
    [TransactionReport_ID] uniqueidentifier NULL,
    [FilterType] int NULL,
    [Filter_ID] uniqueidentifier NULL,
    [TransactionType] int NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionReportFilter] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TransactionRequest] (
    [TransactionRequestID] int IDENTITY(1,1) NOT NULL,
    [RequestedBy] uniqueidentifier NULL,
    [RequestDateTime] datetime NULL,
    [Value] int NULL,
    [Amount] int NULL,
    [FullProgramming] bit NULL,
    CONSTRAINT [PK_TransactionRequest] PRIMARY KEY ([TransactionRequestID])
)
GO

CREATE TABLE [TRANSACTIONS] (
    [TransactionRequestID] int NOT NULL,
    [OPERATIONID] int NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TRANSACTIONS] PRIMARY KEY ([TransactionRequestID], [OPERATIONID])
)
GO

CREATE TABLE [TransactionResponse] (
    [ID] uniqueidentifier NOT NULL,
    [Alarm_ID] uniqueidentifier NOT NULL,
    [Comment] nvarchar(max) NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionResponse] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TransactionSettings] (
    [ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NULL,
    [Name] nvarchar(50) NULL,
    [Active] bit NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettings] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [TransactionSettingsCommandActions] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [CommandAction_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsCommandActions] PRIMARY KEY ([TransactionSettings_ID], [CommandAction_ID])
)
GO

CREATE TABLE [TransactionSettingsEmailActions] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [EmailAction_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsEmailActions] PRIMARY KEY ([TransactionSettings_ID], [EmailAction_ID])
)
GO

CREATE TABLE [TransactionSettingsEscalations] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [Escalation_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsEscalations] PRIMARY KEY ([TransactionSettings_ID], [Escalation_ID])
)
GO

CREATE TABLE [TransactionSettingsMapActions] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [MapAction_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsMapActions] PRIMARY KEY ([TransactionSettings_ID], [MapAction_ID])
)
GO

CREATE TABLE [TransactionSettingsVideoActions] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [VideoAction_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsVideoActions] PRIMARY KEY ([TransactionSettings_ID], [VideoAction_ID])
)
GO

CREATE TABLE [TransactionSettingsViewFilters] (
    [TransactionSettings_ID] uniqueidentifier NOT NULL,
    [ViewFilter_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_TransactionSettingsViewFilters] PRIMARY KEY ([TransactionSettings_ID], [ViewFilter_ID])
)
GO

CREATE TABLE [ValvivioIdentity] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Password] nvarchar(255) NULL,
    [RequiresPasswordReset] bit NULL DEFAULT 0,
    [Salt] nvarchar(255) NULL,
    [PasswordLastUpdate] datetime NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioIdentity] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ValvivioImage] (
    [ID] uniqueidentifier NOT NULL,
    [Contents] varbinary(max) NULL,
    [Type] int NULL,
    [Extension] int NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioImage] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ValvivioPrincipal] (
    [ID] uniqueidentifier NOT NULL,
    [Identity_Name] nvarchar(50) NULL,
    [GivenName] nvarchar(50) NULL,
    [Surname] nvarchar(50) NULL,
    [Type] int NULL,
    [Identity_Type] int NULL DEFAULT 0,
    [IdentitySID] nvarchar(255) NULL,
    [Photo] varbinary(max) NULL,
    [IsActive] bit NULL DEFAULT 0,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioPrincipal] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ValvivioPrincipalPreferences] (
    [ValvivioPrincipal_ID] uniqueidentifier NOT NULL,
    [PreferencesXML] varbinary(max) NULL,
    [StatusLayoutXML] varbinary(max) NULL,
    [RememberedPreferencesXML] varbinary(max) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioPrincipalPreferences] PRIMARY KEY ([ValvivioPrincipal_ID])
)
GO

CREATE TABLE [ValvivioPrincipalRoles] (
    [ValvivioPrincipal_ID] uniqueidentifier NOT NULL,
    [Role] nvarchar(50) NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioPrincipalRoles] PRIMARY KEY ([ValvivioPrincipal_ID], [Role])
)
GO

CREATE TABLE [ValvivioPrincipalSites] (
    [ValvivioPrincipal_ID] uniqueidentifier NOT NULL,
    [Site_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ValvivioPrincipalSites] PRIMARY KEY ([ValvivioPrincipal_ID], [Site_ID])
)
GO

CREATE TABLE [ValvivioPrincipalWorkingSites] (
    [ValvivioPrincipal_ID] uniqueidentifier NULL,
    [Site_ID] uniqueidentifier NULL,
    [Session_ID] uniqueidentifier NULL
)
GO

CREATE TABLE [VideoAction] (
    [ID] uniqueidentifier NOT NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [DuringTimeZone] bit NULL DEFAULT 0,
    [VideoDevice_ID] uniqueidentifier NULL,
    [Camera_ID] uniqueidentifier NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_VideoAction] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [VideoDevice] (
    [ID] uniqueidentifier NOT NULL,
    [Name] nvarchar(50) NULL,
    [Type] int NULL,
    [Host] nvarchar(50) NULL,
    [Port] int NULL,
    [UserName] nvarchar(50) NULL,
    [Password] nvarchar(50) NULL,
    [Authentication] int NULL,
    [Settings] varbinary(max) NULL,
    [SecurityLevel] int NULL,
    [LastUpdate] datetime NULL,
    [LastUpdateBy] uniqueidentifier NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_VideoDevice] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ViewFilter] (
    [ID] uniqueidentifier NOT NULL,
    [Priority_ID] uniqueidentifier NULL,
    [TimeZone_ID] uniqueidentifier NULL,
    [Sound_ID] uniqueidentifier NULL,
    [TextColor] nvarchar(50) NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ViewFilter] PRIMARY KEY ([ID])
)
GO

CREATE TABLE [ViewFilterPrincipals] (
    [ViewFilter_ID] uniqueidentifier NOT NULL,
    [ValvivioPrincipal_ID] uniqueidentifier NOT NULL,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_ViewFilterPrincipals] PRIMARY KEY ([ViewFilter_ID], [ValvivioPrincipal_ID])
)
GO

CREATE TABLE [Visit] (
    [ID] uniqueidentifier NOT NULL,
    [Arrival] datetime NULL,
    [Departure] datetime NULL,
    [Status] int NULL,
    [Comment] nvarchar(max) NULL,
    [Deleted] bit NOT NULL DEFAULT 0,
    [RowVersion] rowversion NOT NULL,
    CONSTRAINT [PK_Visit] PRIMARY KEY ([ID])
)
GO

-- Foreign keys

-- A transaction setting's device assignments, logging filter, response instruction and links to
-- its actions, escalations and view filters go with it (TransactionSettings.Delete writes only the
-- setting's row).
ALTER TABLE [DeviceTransaction] ADD CONSTRAINT [FK_DeviceTransaction_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [LoggingFilter] ADD CONSTRAINT [FK_LoggingFilter_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [ResponseInstruction] ADD CONSTRAINT [FK_ResponseInstruction_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsCommandActions] ADD CONSTRAINT [FK_TransactionSettingsCommandActions_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsEmailActions] ADD CONSTRAINT [FK_TransactionSettingsEmailActions_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsEscalations] ADD CONSTRAINT [FK_TransactionSettingsEscalations_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsMapActions] ADD CONSTRAINT [FK_TransactionSettingsMapActions_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsVideoActions] ADD CONSTRAINT [FK_TransactionSettingsVideoActions_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

ALTER TABLE [TransactionSettingsViewFilters] ADD CONSTRAINT [FK_TransactionSettingsViewFilters_TransactionSettings] FOREIGN KEY ([TransactionSettings_ID]) REFERENCES [TransactionSettings] ([ID]) ON DELETE CASCADE
GO

-- Views

-- The three offline views of an E-Plex door are filtered by the door's integer Number (DoorID).
-- '846E966E-0000-0000-0000-0000846E966E' is the "not assigned" time zone.
CREATE VIEW [vMUAccessSchedules] AS
SELECT ED.[Number] AS DoorID, ED.ID AS EPlexDoor_ID, G.ID AS Group_ID, G.[Number] AS GroupNumber,
       G.Name AS GroupName, TZ.ID AS TimeZone_ID, TZ.Name AS TimeZoneName,
       S.MondayStart, S.MondayStop, S.TuesdayStart, S.TuesdayStop, S.WednesdayStart, S.WednesdayStop,
       S.ThursdayStart, S.ThursdayStop, S.FridayStart, S.FridayStop, S.SaturdayStart, S.SaturdayStop,
       S.SundayStart, S.SundayStop, S.Holiday1Start, S.Holiday1Stop, S.Holiday2Start, S.Holiday2Stop,
       S.Holiday3Start, S.Holiday3Stop
FROM EPlexGroupAccessLevel EGAL
INNER JOIN EPlexDoor ED ON ED.ID = EGAL.EPlexDoor_ID
INNER JOIN [Group] G ON G.ID = EGAL.Group_ID
INNER JOIN TimeZone TZ ON TZ.ID = EGAL.TimeZone_ID
LEFT OUTER JOIN Schedule S ON S.TimeZone_ID = TZ.ID AND S.Deleted = 0
WHERE ED.Deleted = 0 AND G.Deleted = 0 AND G.IsEPlex = 1
  AND EGAL.TimeZone_ID <> '846E966E-0000-0000-0000-0000846E966E'
GO

CREATE VIEW [vMUDoorsHolidayVacation] AS
SELECT ED.[Number] AS DoorID, ED.ID AS EPlexDoor_ID, H.ID AS Holiday_ID, H.Name, H.HolidayDate,
       H.RecurrenceMode, H.RecurrenceMonth, H.RecurrenceWeek, H.RecurrenceDay, SH.HolidayType
FROM EPlexDoor ED
INNER JOIN DoorGroup DG ON DG.ID = ED.DoorGroup_ID
INNER JOIN SiteHolidays SH ON SH.Site_ID = DG.Site_ID AND SH.IncludeInEPlex = 1
INNER JOIN Holiday H ON H.ID = SH.Holiday_ID
WHERE ED.Deleted = 0 AND H.Deleted = 0
GO

CREATE VIEW [vMUENTDoorUserList] AS
SELECT DISTINCT ED.[Number] AS DoorID, PT.EPlexPersonType AS UserTypeID, ED.ID AS EPlexDoor_ID,
       P.ID AS Person_ID, P.GivenName, P.Surname, C.ID AS Credential_ID, C.EPlexHexNumber, C.PIN
FROM EPlexGroupAccessLevel EGAL
INNER JOIN EPlexDoor ED ON ED.ID = EGAL.EPlexDoor_ID
INNER JOIN [Group] G ON G.ID = EGAL.Group_ID
INNER JOIN CredentialSiteGroups CSG ON CSG.Group_ID = EGAL.Group_ID
INNER JOIN Credential C ON C.ID = CSG.Credential_ID
INNER JOIN PersonCredentials PC ON PC.Credential_ID = C.ID
INNER JOIN Person P ON P.ID = PC.Person_ID
INNER JOIN PersonType PT ON PT.ID = P.PersonType_ID
WHERE ED.Deleted = 0 AND G.Deleted = 0 AND G.IsEPlex = 1 AND C.Deleted = 0 AND C.IsActive = 1
  AND P.Deleted = 0 AND P.IsActive = 1 AND PT.EPlexPersonType > -1
  AND EGAL.TimeZone_ID <> '846E966E-0000-0000-0000-0000846E966E'
GO

-- Insert and Update procedures

CREATE PROCEDURE [InsertACU]
    @Panel_ID uniqueidentifier,
    @PowerFailureOutput_ID uniqueidentifier,
    @InvalidCredentialOutput_ID uniqueidentifier,
    @KeypadDuressOutput_ID uniqueidentifier,
    @TamperOutput_ID uniqueidentifier,
    @PowerFailureDelay int,
    @GlobalIODoorHeldOpen bit,
    @GlobalIODoorAlarmTripped bit,
    @AntiPassback_ID uniqueidentifier
AS
    INSERT INTO [ACU] ([Panel_ID], [PowerFailureOutput_ID], [InvalidCredentialOutput_ID], [KeypadDuressOutput_ID], [TamperOutput_ID], [PowerFailureDelay], [GlobalIODoorHeldOpen], [GlobalIODoorAlarmTripped], [AntiPassback_ID])
    VALUES (@Panel_ID, @PowerFailureOutput_ID, @InvalidCredentialOutput_ID, @KeypadDuressOutput_ID, @TamperOutput_ID, @PowerFailureDelay, @GlobalIODoorHeldOpen, @GlobalIODoorAlarmTripped, @AntiPassback_ID)
    SELECT [RowVersion] FROM [ACU] WHERE [Panel_ID] = @Panel_ID
GO

CREATE PROCEDURE [InsertADAgent]
    @ID uniqueidentifier,
    @CredentialType int,
    @CredentialProperty nvarchar(50),
    @OnCredentialChange int,
    @SiteProperty nvarchar(50),
    @SyncGroup nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [ADAgent] ([ID], [CredentialType], [CredentialProperty], [OnCredentialChange], [SiteProperty], [SyncGroup], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @CredentialType, @CredentialProperty, @OnCredentialChange, @SiteProperty, @SyncGroup, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [ADAgent] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertAlarmWatch]
    @Site_ID uniqueidentifier,
    @Delay int,
    @Direction int,
    @ActiveOnly bit,
    @NotUsedReader bit,
    @IncludeReportSettings bit
AS
    INSERT INTO [AlarmWatch] ([Site_ID], [Delay], [Direction], [ActiveOnly], [NotUsedReader], [IncludeReportSettings])
    VALUES (@Site_ID, @Delay, @Direction, @ActiveOnly, @NotUsedReader, @IncludeReportSettings)
    SELECT [RowVersion] FROM [AlarmWatch] WHERE [Site_ID] = @Site_ID
GO

CREATE PROCEDURE [InsertAlarmWatchReaders]
    @Site_ID uniqueidentifier,
    @Reader_ID uniqueidentifier
AS
    INSERT INTO [AlarmWatchReaders] ([Site_ID], [Reader_ID])
    VALUES (@Site_ID, @Reader_ID)
    SELECT [RowVersion] FROM [AlarmWatchReaders] WHERE [Site_ID] = @Site_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [InsertAntiPassback]
    @ID uniqueidentifier,
    @AntiPassbackMode int,
    @AntiPassbackTimedMinutes int,
    @AntiPassbackGlobalExecutive bit
AS
    INSERT INTO [AntiPassback] ([ID], [AntiPassbackMode], [AntiPassbackTimedMinutes], [AntiPassbackGlobalExecutive])
    VALUES (@ID, @AntiPassbackMode, @AntiPassbackTimedMinutes, @AntiPassbackGlobalExecutive)
    SELECT [RowVersion] FROM [AntiPassback] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertAntiPassbackGroups]
    @AntiPassback_ID uniqueidentifier,
    @Group_ID uniqueidentifier
AS
    INSERT INTO [AntiPassbackGroups] ([AntiPassback_ID], [Group_ID])
    VALUES (@AntiPassback_ID, @Group_ID)
    SELECT [RowVersion] FROM [AntiPassbackGroups] WHERE [AntiPassback_ID] = @AntiPassback_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [InsertAuxiliaryOutput]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @OffName nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [AuxiliaryOutput] ([ID], [Panel_ID], [Number], [Name], [OffName], [Location], [TimeZone_ID], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @OffName, @Location, @TimeZone_ID, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [AuxiliaryOutput] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertAvailableLicenses]
    @ID uniqueidentifier,
    @License_ID uniqueidentifier,
    @LicenseType int,
    @Owner_ID uniqueidentifier,
    @WorkStation nvarchar(255),
    @SoftwareName nvarchar(50),
    @DateAssigned datetime
AS
    INSERT INTO [AvailableLicenses] ([ID], [License_ID], [LicenseType], [Owner_ID], [WorkStation], [SoftwareName], [DateAssigned])
    VALUES (@ID, @License_ID, @LicenseType, @Owner_ID, @WorkStation, @SoftwareName, @DateAssigned)
    SELECT [RowVersion] FROM [AvailableLicenses] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertBank]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Name nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Bank] ([ID], [Site_ID], [Name], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Site_ID, @Name, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Bank] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertBankFloors]
    @Bank_ID uniqueidentifier,
    @Floor_ID uniqueidentifier
AS
    INSERT INTO [BankFloors] ([Bank_ID], [Floor_ID])
    VALUES (@Bank_ID, @Floor_ID)
    SELECT [RowVersion] FROM [BankFloors] WHERE [Bank_ID] = @Bank_ID AND [Floor_ID] = @Floor_ID
GO

CREATE PROCEDURE [InsertCamera]
    @ID uniqueidentifier,
    @VideoDevice_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(50),
    @Type int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [Camera] ([ID], [VideoDevice_ID], [Number], [Name], [Location], [Type], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @VideoDevice_ID, @Number, @Name, @Location, @Type, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [Camera] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertCommunicationServer]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @ListenPort int,
    @EncryptionLength int,
    @EncryptionKey nvarchar(64),
    @OutputFilePath nvarchar(255),
    @UDPRemoteHost nvarchar(50),
    @UDPRemotePort int,
    @UDPLocalHost nvarchar(50),
    @UDPLocalPort int,
    @KONEPrimaryHost nvarchar(50),
    @KONEPrimaryPort int,
    @KONEBackupHost nvarchar(50),
    @KONEBackupPort int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [CommunicationServers] ([ID], [Name], [ListenPort], [EncryptionLength], [EncryptionKey], [OutputFilePath], [UDPRemoteHost], [UDPRemotePort], [UDPLocalHost], [UDPLocalPort], [KONEPrimaryHost], [KONEPrimaryPort], [KONEBackupHost], [KONEBackupPort], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Name, @ListenPort, @EncryptionLength, @EncryptionKey, @OutputFilePath, @UDPRemoteHost, @UDPRemotePort, @UDPLocalHost, @UDPLocalPort, @KONEPrimaryHost, @KONEPrimaryPort, @KONEBackupHost, @KONEBackupPort, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [CommunicationServers] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertContact]
    @ID uniqueidentifier,
    @Person_ID uniqueidentifier
AS
    INSERT INTO [Contact] ([ID], [Person_ID])
    VALUES (@ID, @Person_ID)
    SELECT [RowVersion] FROM [Contact] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertCredential]
    @ID uniqueidentifier,
    @Number nvarchar(50),
    @HexNumber nvarchar(50),
    @EPlexHexNumber nvarchar(16),
    @PIN int,
    @Type int,
    @Name nvarchar(16),
    @RegistrationKey nvarchar(50),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [Credential] ([ID], [Number], [HexNumber], [EPlexHexNumber], [PIN], [Type], [Name], [RegistrationKey], [IsActive], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Number, @HexNumber, @EPlexHexNumber, @PIN, @Type, @Name, @RegistrationKey, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [Credential] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertCredentialSettingsBySite]
    @Credential_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @IsTemporary bit,
    @LimitedUses int,
    @OriginalLimitedUses int,
    @ValidFrom datetime,
    @ValidTo datetime,
    @TemporaryGroup_ID uniqueidentifier
AS
    INSERT INTO [CredentialSettingsBySite] ([Credential_ID], [Site_ID], [IsTemporary], [LimitedUses], [OriginalLimitedUses], [ValidFrom], [ValidTo], [TemporaryGroup_ID])
    VALUES (@Credential_ID, @Site_ID, @IsTemporary, @LimitedUses, @OriginalLimitedUses, @ValidFrom, @ValidTo, @TemporaryGroup_ID)
    SELECT [RowVersion] FROM [CredentialSettingsBySite] WHERE [Credential_ID] = @Credential_ID AND [Site_ID] = @Site_ID
GO

CREATE PROCEDURE [InsertCredentialSiteGroups]
    @Credential_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Group_ID uniqueidentifier
AS
    INSERT INTO [CredentialSiteGroups] ([Credential_ID], [Site_ID], [Group_ID])
    VALUES (@Credential_ID, @Site_ID, @Group_ID)
    SELECT [RowVersion] FROM [CredentialSiteGroups] WHERE [Credential_ID] = @Credential_ID AND [Site_ID] = @Site_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [InsertDeviceStatus]
    @Device_ID uniqueidentifier,
    @Status int,
    @TroubleStatus int,
    @ArmedStatus int,
    @ArmedStatusReason int,
    @DefaultArmedStatus int,
    @ArmedStatusUpdateOn datetime,
    @ArmedStatusUpdateBy uniqueidentifier,
    @BatteryStatus int,
    @SignalStrength int,
    @LockDownStatus int,
    @NetworkStatus int,
    @CommsErrorCount int,
    @LastPolled datetime,
    @TimedUnlock datetime,
    @Dirty bit,
    @InService bit,
    @MUExpectedSyncTime datetime
AS
    INSERT INTO [DeviceStatus] ([Device_ID], [Status], [TroubleStatus], [ArmedStatus], [ArmedStatusReason], [DefaultArmedStatus], [ArmedStatusUpdateOn], [ArmedStatusUpdateBy], [BatteryStatus], [SignalStrength], [LockDownStatus], [NetworkStatus], [CommsErrorCount], [LastPolled], [TimedUnlock], [Dirty], [InService], [MUExpectedSyncTime])
    VALUES (@Device_ID, @Status, @TroubleStatus, @ArmedStatus, @ArmedStatusReason, @DefaultArmedStatus, @ArmedStatusUpdateOn, @ArmedStatusUpdateBy, @BatteryStatus, @SignalStrength, @LockDownStatus, @NetworkStatus, @CommsErrorCount, @LastPolled, @TimedUnlock, @Dirty, @InService, @MUExpectedSyncTime)
    SELECT [RowVersion] FROM [DeviceStatus] WHERE [Device_ID] = @Device_ID
GO

CREATE PROCEDURE [InsertDeviceTransaction]
    @ID uniqueidentifier,
    @TransactionSettings_ID uniqueidentifier,
    @Device_ID uniqueidentifier,
    @DeviceType int,
    @Parent_ID uniqueidentifier,
    @TransactionType int
AS
    INSERT INTO [DeviceTransaction] ([ID], [TransactionSettings_ID], [Device_ID], [DeviceType], [Parent_ID], [TransactionType])
    VALUES (@ID, @TransactionSettings_ID, @Device_ID, @DeviceType, @Parent_ID, @TransactionType)
    SELECT [RowVersion] FROM [DeviceTransaction] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertDoor]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @AccessibilityDoorHeldOpenTime int,
    @AccessibilityRelayUnlockTime int,
    @DoorHeldOpenOutput_ID uniqueidentifier,
    @DoorHeldOpenTime int,
    @ForcedEntryOutput_ID uniqueidentifier,
    @OperationMode int,
    @RelayUnlockTime int,
    @DualCustodyTimeZone_ID uniqueidentifier,
    @DualCustodyTimeOut int,
    @DualCustodyOnMode int,
    @DualCustodyOffMode int,
    @ShuntOnly bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Door] ([ID], [Panel_ID], [Number], [Name], [Location], [TimeZone_ID], [AccessibilityDoorHeldOpenTime], [AccessibilityRelayUnlockTime], [DoorHeldOpenOutput_ID], [DoorHeldOpenTime], [ForcedEntryOutput_ID], [OperationMode], [RelayUnlockTime], [DualCustodyTimeZone_ID], [DualCustodyTimeOut], [DualCustodyOnMode], [DualCustodyOffMode], [ShuntOnly], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Location, @TimeZone_ID, @AccessibilityDoorHeldOpenTime, @AccessibilityRelayUnlockTime, @DoorHeldOpenOutput_ID, @DoorHeldOpenTime, @ForcedEntryOutput_ID, @OperationMode, @RelayUnlockTime, @DualCustodyTimeZone_ID, @DualCustodyTimeOut, @DualCustodyOnMode, @DualCustodyOffMode, @ShuntOnly, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Door] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertDoorGroup]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [DoorGroup] ([ID], [Site_ID], [Number], [Name], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Site_ID, @Number, @Name, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [DoorGroup] WHERE [ID] = @ID
GO
CREATE PROCEDURE [InsertDoorGroupSchedule]
    @DoorGroup_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @TimeZoneOnMode int,
    @PassageMode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [DoorGroupSchedules] ([DoorGroup_ID], [TimeZone_ID], [TimeZoneOnMode], [PassageMode], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@DoorGroup_ID, @TimeZone_ID, @TimeZoneOnMode, @PassageMode, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [DoorGroupSchedules] WHERE [DoorGroup_ID] = @DoorGroup_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [InsertDoorReaders]
    @Door_ID uniqueidentifier,
    @Reader_ID uniqueidentifier
AS
    INSERT INTO [DoorReaders] ([Door_ID], [Reader_ID])
    VALUES (@Door_ID, @Reader_ID)
    SELECT [RowVersion] FROM [DoorReaders] WHERE [Door_ID] = @Door_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [InsertECU]
    @Panel_ID uniqueidentifier,
    @Bank_ID uniqueidentifier,
    @FloorSelectionTime int,
    @TelephoneSelectionTime int,
    @SubType int,
    @Kiosk int,
    @Floor_Number int,
    @Deleted bit
AS
    INSERT INTO [ECU] ([Panel_ID], [Bank_ID], [FloorSelectionTime], [TelephoneSelectionTime], [SubType], [Kiosk], [Floor_Number], [Deleted])
    VALUES (@Panel_ID, @Bank_ID, @FloorSelectionTime, @TelephoneSelectionTime, @SubType, @Kiosk, @Floor_Number, @Deleted)
    SELECT [RowVersion] FROM [ECU] WHERE [Panel_ID] = @Panel_ID
GO

CREATE PROCEDURE [InsertEmergencyContact]
    @ID uniqueidentifier,
    @ResponseInstruction_ID uniqueidentifier,
    @Number int,
    @Details nvarchar(255)
AS
    INSERT INTO [EmergencyContact] ([ID], [ResponseInstruction_ID], [Number], [Details])
    VALUES (@ID, @ResponseInstruction_ID, @Number, @Details)
    SELECT [RowVersion] FROM [EmergencyContact] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertEPlexDoor]
    @ID uniqueidentifier,
    @DoorGroup_ID uniqueidentifier,
    @Gateway_ID uniqueidentifier,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @LockModel int,
    @IsWireless bit,
    @UnlockTime int,
    @DoorHeldOpenTime int,
    @BuzzerVolume int,
    @TamperCount int,
    @ShuntTimer int,
    @ManualPassageDuration int,
    @FunctionType int,
    @ZAC int,
    @MACAddress nvarchar(50),
    @AVRBootVersion nvarchar(10),
    @AVRVersion nvarchar(10),
    @EmberVersion nvarchar(10),
    @FirmwareVersion nvarchar(10),
    @BootVersion nvarchar(10),
    @TimeZone_ID uniqueidentifier,
    @P3Capability int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [EPlexDoor] ([ID], [DoorGroup_ID], [Gateway_ID], [Name], [Location], [LockModel], [IsWireless], [UnlockTime], [DoorHeldOpenTime], [BuzzerVolume], [TamperCount], [ShuntTimer], [ManualPassageDuration], [FunctionType], [ZAC], [MACAddress], [AVRBootVersion], [AVRVersion], [EmberVersion], [FirmwareVersion], [BootVersion], [TimeZone_ID], [P3Capability], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @DoorGroup_ID, @Gateway_ID, @Name, @Location, @LockModel, @IsWireless, @UnlockTime, @DoorHeldOpenTime, @BuzzerVolume, @TamperCount, @ShuntTimer, @ManualPassageDuration, @FunctionType, @ZAC, @MACAddress, @AVRBootVersion, @AVRVersion, @EmberVersion, @FirmwareVersion, @BootVersion, @TimeZone_ID, @P3Capability, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [EPlexDoor] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertEPlexPresent3Groups]
    @Door_ID uniqueidentifier,
    @Group_ID uniqueidentifier
AS
    INSERT INTO [EPlexPresent3Groups] ([Door_ID], [Group_ID])
    VALUES (@Door_ID, @Group_ID)
    SELECT [RowVersion] FROM [EPlexPresent3Groups] WHERE [Door_ID] = @Door_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [InsertEscalationOutputs]
    @Escalation_ID uniqueidentifier,
    @AuxiliaryOutput_ID uniqueidentifier
AS
    INSERT INTO [EscalationOutputs] ([Escalation_ID], [AuxiliaryOutput_ID])
    VALUES (@Escalation_ID, @AuxiliaryOutput_ID)
    SELECT [RowVersion] FROM [EscalationOutputs] WHERE [Escalation_ID] = @Escalation_ID AND [AuxiliaryOutput_ID] = @AuxiliaryOutput_ID
GO

CREATE PROCEDURE [InsertFailedLoginAttempts]
    @UserName nvarchar(50),
    @Workstation nvarchar(255),
    @SoftwareName nvarchar(50),
    @NumberOfAttempts int,
    @LastLockedOut datetime
AS
    INSERT INTO [FailedLoginAttempts] ([UserName], [Workstation], [SoftwareName], [NumberOfAttempts], [LastLockedOut])
    VALUES (@UserName, @Workstation, @SoftwareName, @NumberOfAttempts, @LastLockedOut)
GO

CREATE PROCEDURE [InsertFirstPersonIn]
    @TimeZone_ID uniqueidentifier,
    @Reader_ID uniqueidentifier
AS
    INSERT INTO [FirstPersonIn] ([TimeZone_ID], [Reader_ID])
    VALUES (@TimeZone_ID, @Reader_ID)
    SELECT [RowVersion] FROM [FirstPersonIn] WHERE [TimeZone_ID] = @TimeZone_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [InsertFloor]
    @ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @PhysicalFloorNumber int,
    @DestinationFrontOnMode bit,
    @DestinationRearOnMode bit,
    @DestinationFrontOffMode bit,
    @DestinationRearOffMode bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Floor] ([ID], [Number], [Name], [Location], [TimeZone_ID], [PhysicalFloorNumber], [DestinationFrontOnMode], [DestinationRearOnMode], [DestinationFrontOffMode], [DestinationRearOffMode], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Number, @Name, @Location, @TimeZone_ID, @PhysicalFloorNumber, @DestinationFrontOnMode, @DestinationRearOnMode, @DestinationFrontOffMode, @DestinationRearOffMode, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Floor] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertGateway]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @MACAddress nvarchar(50),
    @Channels int,
    @IsGateway bit,
    @ServerName nvarchar(50),
    @ServerIP nvarchar(50),
    @ConnectionType int,
    @DHCP bit,
    @IPAddress nvarchar(50),
    @SubnetMask nvarchar(50),
    @DNSServer nvarchar(50),
    @DefaultGateway nvarchar(50),
    @AVRBootVersion nvarchar(10),
    @AVRVersion nvarchar(10),
    @EmberVersion nvarchar(10),
    @ControllerVersion nvarchar(10),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [Gateway] ([ID], [Name], [Location], [MACAddress], [Channels], [IsGateway], [ServerName], [ServerIP], [ConnectionType], [DHCP], [IPAddress], [SubnetMask], [DNSServer], [DefaultGateway], [AVRBootVersion], [AVRVersion], [EmberVersion], [ControllerVersion], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Name, @Location, @MACAddress, @Channels, @IsGateway, @ServerName, @ServerIP, @ConnectionType, @DHCP, @IPAddress, @SubnetMask, @DNSServer, @DefaultGateway, @AVRBootVersion, @AVRVersion, @EmberVersion, @ControllerVersion, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [Gateway] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertGroup]
    @ID uniqueidentifier,
    @Number int,
    @IsVisitor bit,
    @Name nvarchar(50),
    @Active bit,
    @IsEPlex bit,
    @IntrusionUserNumber int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Group] ([ID], [Number], [IsVisitor], [Name], [Active], [IsEPlex], [IntrusionUserNumber], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Number, @IsVisitor, @Name, @Active, @IsEPlex, @IntrusionUserNumber, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Group] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertImageLookup]
    @ObjectID uniqueidentifier,
    @ValvivioImage_ID uniqueidentifier,
    @Default bit
AS
    INSERT INTO [ImageLookup] ([ObjectID], [ValvivioImage_ID], [Default])
    VALUES (@ObjectID, @ValvivioImage_ID, @Default)
    SELECT [RowVersion] FROM [ImageLookup] WHERE [ObjectID] = @ObjectID AND [ValvivioImage_ID] = @ValvivioImage_ID
GO

CREATE PROCEDURE [InsertInput]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @Mode int,
    @AssignedOutput_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Input] ([ID], [Panel_ID], [Number], [Name], [Location], [TimeZone_ID], [Mode], [AssignedOutput_ID], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Location, @TimeZone_ID, @Mode, @AssignedOutput_ID, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Input] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIntrusionArea]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @IsActive bit,
    @Location nvarchar(255),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [IntrusionArea] ([ID], [Panel_ID], [Number], [Name], [IsActive], [Location], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @IsActive, @Location, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [IntrusionArea] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIntrusionPartition]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [IntrusionPartition] ([ID], [Panel_ID], [Number], [Name], [Location], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Location, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [IntrusionPartition] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIntrusionUser]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Name nvarchar(50),
    @Number int,
    @PIN int,
    @Description nvarchar(255),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [IntrusionUser] ([ID], [Panel_ID], [Name], [Number], [PIN], [Description], [IsActive], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Name, @Number, @PIN, @Description, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [IntrusionUser] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIntrusionZone]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [IntrusionZone] ([ID], [Panel_ID], [Number], [Name], [Location], [IsActive], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Location, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [IntrusionZone] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIOCB]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @Timer int,
    @Type int,
    @TimeZone_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [IOCB] ([ID], [Panel_ID], [Number], [Name], [Location], [Timer], [Type], [TimeZone_ID], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Location, @Timer, @Type, @TimeZone_ID, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [IOCB] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIOCBRule]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @PrimaryInput_ID uniqueidentifier,
    @InputOperator int,
    @SecondaryInput_ID uniqueidentifier,
    @Output_ID uniqueidentifier,
    @Mode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [IOCBRule] ([ID], [Panel_ID], [PrimaryInput_ID], [InputOperator], [SecondaryInput_ID], [Output_ID], [Mode], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Panel_ID, @PrimaryInput_ID, @InputOperator, @SecondaryInput_ID, @Output_ID, @Mode, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [IOCBRule] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertIORule]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Input_ID uniqueidentifier,
    @Output_ID uniqueidentifier,
    @OutputPanel_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [IORule] ([ID], [Panel_ID], [Input_ID], [Output_ID], [OutputPanel_ID], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Panel_ID, @Input_ID, @Output_ID, @OutputPanel_ID, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [IORule] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertLicense]
    @ID uniqueidentifier,
    @LicenseValue nvarchar(50),
    @IsRegistered bit,
    @LicenseType int,
    @SecurityLevel int,
    @DateCreated datetime,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [License] ([ID], [LicenseValue], [IsRegistered], [LicenseType], [SecurityLevel], [DateCreated], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @LicenseValue, @IsRegistered, @LicenseType, @SecurityLevel, @DateCreated, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [License] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertLoggingReason]
    @ID uniqueidentifier,
    @Reason nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [LoggingReason] ([ID], [Reason], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Reason, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [LoggingReason] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertMap]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Name nvarchar(50),
    @Contents varbinary(max),
    @Height decimal(18,4),
    @Width decimal(18,4),
    @CardTemplateType int,
    @BackgroundImage uniqueidentifier,
    @ResizeDynamicContentToFit bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [Template] ([ID], [Site_ID], [Name], [Contents], [Height], [Width], [CardTemplateType], [BackgroundImage], [ResizeDynamicContentToFit], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Site_ID, @Name, @Contents, @Height, @Width, @CardTemplateType, @BackgroundImage, @ResizeDynamicContentToFit, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [Template] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertMasterHoliday]
    @ID uniqueidentifier,
    @IsMaster bit,
    @Name nvarchar(50),
    @HolidayDate datetime,
    @RecurrenceMode int,
    @RecurrenceMonth int,
    @RecurrenceWeek int,
    @RecurrenceDay int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Holiday] ([ID], [IsMaster], [Name], [HolidayDate], [RecurrenceMode], [RecurrenceMonth], [RecurrenceWeek], [RecurrenceDay], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @IsMaster, @Name, @HolidayDate, @RecurrenceMode, @RecurrenceMonth, @RecurrenceWeek, @RecurrenceDay, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Holiday] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertOptionalField]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Type nvarchar(50),
    @IsGlobal bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [OptionalField] ([ID], [Name], [Type], [IsGlobal], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Name, @Type, @IsGlobal, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [OptionalField] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertPanel]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Type int,
    @Name nvarchar(50),
    @Number int,
    @Location nvarchar(255),
    @FirmwareVersion nvarchar(10),
    @OldPassword nvarchar(8),
    @Password nvarchar(8),
    @RegionalTimeZone nvarchar(50),
    @SerialNumber nvarchar(50),
    @CommsType int,
    @CommsBaudRate int,
    @CommsFailoverIPAddress nvarchar(50),
    @CommsIPAddress nvarchar(50),
    @CommsLocation uniqueidentifier,
    @CommsMasterPanel_ID uniqueidentifier,
    @CommsPort int,
    @CommsReceiverIPAddress nvarchar(50),
    @AccountNumber int,
    @ReaderJumpers int,
    @IOCBComms bit,
    @CardCountdown bit,
    @LockdownLED bit,
    @ReaderLED bit,
    @ExtendedEntryRelay bit,
    @CardLockoutSkip bit,
    @SupervisionMode int,
    @ExtendedMemory bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Panel] ([ID], [Site_ID], [Type], [Name], [Number], [Location], [FirmwareVersion], [OldPassword], [Password], [RegionalTimeZone], [SerialNumber], [CommsType], [CommsBaudRate], [CommsFailoverIPAddress], [CommsIPAddress], [CommsLocation], [CommsMasterPanel_ID], [CommsPort], [CommsReceiverIPAddress], [AccountNumber], [ReaderJumpers], [IOCBComms], [CardCountdown], [LockdownLED], [ReaderLED], [ExtendedEntryRelay], [CardLockoutSkip], [SupervisionMode], [ExtendedMemory], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Site_ID, @Type, @Name, @Number, @Location, @FirmwareVersion, @OldPassword, @Password, @RegionalTimeZone, @SerialNumber, @CommsType, @CommsBaudRate, @CommsFailoverIPAddress, @CommsIPAddress, @CommsLocation, @CommsMasterPanel_ID, @CommsPort, @CommsReceiverIPAddress, @AccountNumber, @ReaderJumpers, @IOCBComms, @CardCountdown, @LockdownLED, @ReaderLED, @ExtendedEntryRelay, @CardLockoutSkip, @SupervisionMode, @ExtendedMemory, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Panel] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertPerson]
    @ID uniqueidentifier,
    @GivenName nvarchar(50),
    @MiddleName nvarchar(50),
    @Surname nvarchar(50),
    @PersonType_ID uniqueidentifier,
    @Accessibility bit,
    @IsActive bit,
    @Comment varbinary(max),
    @Email nvarchar(255),
    @SID nvarchar(50),
    @ADLinked bit,
    @CustomID nvarchar(255),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [Person] ([ID], [GivenName], [MiddleName], [Surname], [PersonType_ID], [Accessibility], [IsActive], [Comment], [Email], [SID], [ADLinked], [CustomID], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @GivenName, @MiddleName, @Surname, @PersonType_ID, @Accessibility, @IsActive, @Comment, @Email, @SID, @ADLinked, @CustomID, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [Person] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertPersonCredentialsHistory]
    @Person_ID uniqueidentifier,
    @Credential_ID uniqueidentifier,
    @Assigned datetime,
    @Removed datetime
AS
    INSERT INTO [PersonCredentialsHistory] ([Person_ID], [Credential_ID], [Assigned], [Removed])
    VALUES (@Person_ID, @Credential_ID, @Assigned, @Removed)
    SELECT [RowVersion] FROM [PersonCredentialsHistory] WHERE [Person_ID] = @Person_ID AND [Credential_ID] = @Credential_ID AND [Assigned] = @Assigned
GO

CREATE PROCEDURE [InsertPersonOptionalFields]
    @ID uniqueidentifier,
    @Person_ID uniqueidentifier,
    @OptionalField_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Value nvarchar(100)
AS
    INSERT INTO [PersonOptionalFields] ([ID], [Person_ID], [OptionalField_ID], [Site_ID], [Value])
    VALUES (@ID, @Person_ID, @OptionalField_ID, @Site_ID, @Value)
    SELECT [RowVersion] FROM [PersonOptionalFields] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertPersonSettingsBySite]
    @Person_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @IntrusionUserNumber int
AS
    INSERT INTO [PersonSettingsBySite] ([Person_ID], [Site_ID], [IntrusionUserNumber])
    VALUES (@Person_ID, @Site_ID, @IntrusionUserNumber)
    SELECT [RowVersion] FROM [PersonSettingsBySite] WHERE [Person_ID] = @Person_ID AND [Site_ID] = @Site_ID
GO

CREATE PROCEDURE [InsertPersonType]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @IsVisitor bit,
    @EPlexPersonType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [PersonType] ([ID], [Name], [IsVisitor], [EPlexPersonType], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Name, @IsVisitor, @EPlexPersonType, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [PersonType] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertPresent3TimeZones]
    @Present3_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier
AS
    INSERT INTO [Present3TimeZones] ([Present3_ID], [TimeZone_ID])
    VALUES (@Present3_ID, @TimeZone_ID)
    SELECT [RowVersion] FROM [Present3TimeZones] WHERE [Present3_ID] = @Present3_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [InsertResponseInstructionContacts]
    @ResponseInstruction_ID uniqueidentifier,
    @Contact_ID uniqueidentifier
AS
    INSERT INTO [ResponseInstructionContacts] ([ResponseInstruction_ID], [Contact_ID])
    VALUES (@ResponseInstruction_ID, @Contact_ID)
    SELECT [RowVersion] FROM [ResponseInstructionContacts] WHERE [ResponseInstruction_ID] = @ResponseInstruction_ID AND [Contact_ID] = @Contact_ID
GO

CREATE PROCEDURE [InsertPresent3]
    @ID uniqueidentifier,
    @Mode int
AS
    INSERT INTO [Present3] ([ID], [Mode])
    VALUES (@ID, @Mode)
    SELECT [RowVersion] FROM [Present3] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdatePresent3]
    @Mode int,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Present3]
    SET [Mode] = @Mode
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Present3] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [InsertReader]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Direction int,
    @TimeZone_ID uniqueidentifier,
    @Present3_ID uniqueidentifier,
    @AntiPassback bit,
    @RTE bit,
    @TimeZoneOnMode int,
    @TimeZoneOffMode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Reader] ([ID], [Panel_ID], [Number], [Name], [Direction], [TimeZone_ID], [Present3_ID], [AntiPassback], [RTE], [TimeZoneOnMode], [TimeZoneOffMode], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Panel_ID, @Number, @Name, @Direction, @TimeZone_ID, @Present3_ID, @AntiPassback, @RTE, @TimeZoneOnMode, @TimeZoneOffMode, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Reader] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateReader]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Direction int,
    @TimeZone_ID uniqueidentifier,
    @Present3_ID uniqueidentifier,
    @AntiPassback bit,
    @RTE bit,
    @TimeZoneOnMode int,
    @TimeZoneOffMode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Reader]
    SET [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Direction] = @Direction,
        [TimeZone_ID] = @TimeZone_ID,
        [Present3_ID] = @Present3_ID,
        [AntiPassback] = @AntiPassback,
        [RTE] = @RTE,
        [TimeZoneOnMode] = @TimeZoneOnMode,
        [TimeZoneOffMode] = @TimeZoneOffMode,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Reader] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [InsertSchedule]
    @ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @MondayStart datetime,
    @MondayStop datetime,
    @TuesdayStart datetime,
    @TuesdayStop datetime,
    @WednesdayStart datetime,
    @WednesdayStop datetime,
    @ThursdayStart datetime,
    @ThursdayStop datetime,
    @FridayStart datetime,
    @FridayStop datetime,
    @SaturdayStart datetime,
    @SaturdayStop datetime,
    @SundayStart datetime,
    @SundayStop datetime,
    @Holiday1Start datetime,
    @Holiday1Stop datetime,
    @Holiday2Start datetime,
    @Holiday2Stop datetime,
    @Holiday3Start datetime,
    @Holiday3Stop datetime,
    @IsDefaultOffSchedule bit,
    @Deleted bit
AS
    INSERT INTO [Schedule] ([ID], [TimeZone_ID], [MondayStart], [MondayStop], [TuesdayStart], [TuesdayStop], [WednesdayStart], [WednesdayStop], [ThursdayStart], [ThursdayStop], [FridayStart], [FridayStop], [SaturdayStart], [SaturdayStop], [SundayStart], [SundayStop], [Holiday1Start], [Holiday1Stop], [Holiday2Start], [Holiday2Stop], [Holiday3Start], [Holiday3Stop], [IsDefaultOffSchedule], [Deleted])
    VALUES (@ID, @TimeZone_ID, @MondayStart, @MondayStop, @TuesdayStart, @TuesdayStop, @WednesdayStart, @WednesdayStop, @ThursdayStart, @ThursdayStop, @FridayStart, @FridayStop, @SaturdayStart, @SaturdayStop, @SundayStart, @SundayStop, @Holiday1Start, @Holiday1Stop, @Holiday2Start, @Holiday2Stop, @Holiday3Start, @Holiday3Stop, @IsDefaultOffSchedule, @Deleted)
    SELECT [RowVersion] FROM [Schedule] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertScheduledTask]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Type int,
    @RunTime int,
    @RunDays int,
    @Email nvarchar(max),
    @TransactionReport_ID uniqueidentifier,
    @ReportFormat int,
    @DeleteDays int,
    @PurgeEventsDays int,
    @PurgeLogsDays int,
    @PurgeVisitsDays int,
    @CompressDatabase bit,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [ScheduledTask] ([ID], [Name], [Type], [RunTime], [RunDays], [Email], [TransactionReport_ID], [ReportFormat], [DeleteDays], [PurgeEventsDays], [PurgeLogsDays], [PurgeVisitsDays], [CompressDatabase], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Name, @Type, @RunTime, @RunDays, @Email, @TransactionReport_ID, @ReportFormat, @DeleteDays, @PurgeEventsDays, @PurgeLogsDays, @PurgeVisitsDays, @CompressDatabase, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [ScheduledTask] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertServerPackage]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Type int,
    @AccessType_ID uniqueidentifier,
    @Status int,
    @DateCreated datetime,
    @DateCompleted datetime,
    @Package nvarchar(4000),
    @RequestedAction int,
    @PackageError nvarchar(255),
    @MemoryLocation nvarchar(40),
    @MemoryBank int,
    @Answer nvarchar(500),
    @MemoryAmount int,
    @Priority int
AS
    INSERT INTO [ServerPackage] ([ID], [Site_ID], [Panel_ID], [Type], [AccessType_ID], [Status], [DateCreated], [DateCompleted], [Package], [RequestedAction], [PackageError], [MemoryLocation], [MemoryBank], [Answer], [MemoryAmount], [Priority])
    VALUES (@ID, @Site_ID, @Panel_ID, @Type, @AccessType_ID, @Status, @DateCreated, @DateCompleted, @Package, @RequestedAction, @PackageError, @MemoryLocation, @MemoryBank, @Answer, @MemoryAmount, @Priority)
    SELECT [RowVersion] FROM [ServerPackage] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertSite]
    @ID uniqueidentifier,
    @Name nvarchar(100),
    @Description nvarchar(255),
    @PollingSuspended bit,
    @AutoUpdate bit,
    @DefaultTimeZone_ID uniqueidentifier,
    @ADAgent bit,
    @ExtendedMemory bit,
    @ResetAntiPassbackTime int,
    @EPlexMasterPIN int,
    @SiteCode nvarchar(50),
    @CardNumber nvarchar(50),
    @EPlexHexNumber nvarchar(50),
    @CustomID nvarchar(255),
    @SiteNotes nvarchar(500),
    @DefaultCredentialType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [Site] ([ID], [Name], [Description], [PollingSuspended], [AutoUpdate], [DefaultTimeZone_ID], [ADAgent], [ExtendedMemory], [ResetAntiPassbackTime], [EPlexMasterPIN], [SiteCode], [CardNumber], [EPlexHexNumber], [CustomID], [SiteNotes], [DefaultCredentialType], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Name, @Description, @PollingSuspended, @AutoUpdate, @DefaultTimeZone_ID, @ADAgent, @ExtendedMemory, @ResetAntiPassbackTime, @EPlexMasterPIN, @SiteCode, @CardNumber, @EPlexHexNumber, @CustomID, @SiteNotes, @DefaultCredentialType, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [Site] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertSiteGroups]
    @Site_ID uniqueidentifier,
    @Group_ID uniqueidentifier
AS
    INSERT INTO [SiteGroups] ([Site_ID], [Group_ID])
    VALUES (@Site_ID, @Group_ID)
    SELECT [RowVersion] FROM [SiteGroups] WHERE [Site_ID] = @Site_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [InsertSiteHolidays]
    @Site_ID uniqueidentifier,
    @Holiday_ID uniqueidentifier,
    @HolidayType int,
    @IncludeInEPlex bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [SiteHolidays] ([Site_ID], [Holiday_ID], [HolidayType], [IncludeInEPlex], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@Site_ID, @Holiday_ID, @HolidayType, @IncludeInEPlex, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [SiteHolidays] WHERE [Site_ID] = @Site_ID AND [Holiday_ID] = @Holiday_ID
GO

CREATE PROCEDURE [InsertSiteOptionalFields]
    @Site_ID uniqueidentifier,
    @OptionalField_ID uniqueidentifier
AS
    INSERT INTO [SiteOptionalFields] ([Site_ID], [OptionalField_ID])
    VALUES (@Site_ID, @OptionalField_ID)
    SELECT [RowVersion] FROM [SiteOptionalFields] WHERE [Site_ID] = @Site_ID AND [OptionalField_ID] = @OptionalField_ID
GO

CREATE PROCEDURE [InsertSiteTimeZones]
    @Site_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @TimeZoneNumber int
AS
    INSERT INTO [SiteTimeZones] ([Site_ID], [TimeZone_ID], [TimeZoneNumber])
    VALUES (@Site_ID, @TimeZone_ID, @TimeZoneNumber)
    SELECT [RowVersion] FROM [SiteTimeZones] WHERE [Site_ID] = @Site_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [InsertSiteVideoDevices]
    @Site_ID uniqueidentifier,
    @VideoDevice_ID uniqueidentifier
AS
    INSERT INTO [SiteVideoDevices] ([Site_ID], [VideoDevice_ID])
    VALUES (@Site_ID, @VideoDevice_ID)
    SELECT [RowVersion] FROM [SiteVideoDevices] WHERE [Site_ID] = @Site_ID AND [VideoDevice_ID] = @VideoDevice_ID
GO

CREATE PROCEDURE [InsertSMTP]
    @ID uniqueidentifier,
    @Host nvarchar(50),
    @From nvarchar(255),
    @MailUser nvarchar(50),
    @Password nvarchar(50),
    @TimeOut int,
    @AuthenticationType int,
    @Port int,
    @EnableSSL bit,
    @UseNonDefaultCredentials bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [SMTP] ([ID], [Host], [From], [MailUser], [Password], [TimeOut], [AuthenticationType], [Port], [EnableSSL], [UseNonDefaultCredentials], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Host, @From, @MailUser, @Password, @TimeOut, @AuthenticationType, @Port, @EnableSSL, @UseNonDefaultCredentials, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [SMTP] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertSoftwareConnections]
    @PrincipalID uniqueidentifier,
    @MachineName nvarchar(50),
    @PrincipalName nvarchar(255),
    @LastSeen datetime,
    @LastLogIn datetime,
    @SoftwareVersion nvarchar(50),
    @SoftwareName nvarchar(50)
AS
    INSERT INTO [SoftwareConnections] ([PrincipalID], [MachineName], [PrincipalName], [LastSeen], [LastLogIn], [SoftwareVersion], [SoftwareName])
    VALUES (@PrincipalID, @MachineName, @PrincipalName, @LastSeen, @LastLogIn, @SoftwareVersion, @SoftwareName)
GO

CREATE PROCEDURE [InsertSystemTransactionItems]
    @SystemTransaction_ID uniqueidentifier,
    @ObjectID uniqueidentifier,
    @Type nvarchar(255),
    @ListPosition int
AS
    INSERT INTO [SystemTransactionItems] ([SystemTransaction_ID], [ObjectID], [Type], [ListPosition])
    VALUES (@SystemTransaction_ID, @ObjectID, @Type, @ListPosition)
GO

CREATE PROCEDURE [InsertTimeZoneStatus]
    @TimeZone_ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Status bit
AS
    INSERT INTO [TimeZoneStatus] ([TimeZone_ID], [Panel_ID], [Status])
    VALUES (@TimeZone_ID, @Panel_ID, @Status)
    SELECT [RowVersion] FROM [TimeZoneStatus] WHERE [TimeZone_ID] = @TimeZone_ID AND [Panel_ID] = @Panel_ID
GO
CREATE PROCEDURE [InsertTimeZone]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Type int,
    @GlobalMessage bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [TimeZone] ([ID], [Name], [Type], [GlobalMessage], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Name, @Type, @GlobalMessage, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [TimeZone] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertTotalPeopleByHourReport]
    @Site_ID uniqueidentifier,
    @Active bit
AS
    INSERT INTO [TotalPeopleByHourReport] ([Site_ID], [Active])
    VALUES (@Site_ID, @Active)
    SELECT [RowVersion] FROM [TotalPeopleByHourReport] WHERE [Site_ID] = @Site_ID
GO

CREATE PROCEDURE [InsertTotalPeopleByHourReportReaders]
    @Site_ID uniqueidentifier,
    @Reader_ID uniqueidentifier
AS
    INSERT INTO [TotalPeopleByHourReportReaders] ([Site_ID], [Reader_ID])
    VALUES (@Site_ID, @Reader_ID)
    SELECT [RowVersion] FROM [TotalPeopleByHourReportReaders] WHERE [Site_ID] = @Site_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [InsertTransactionReportFilter]
    @ID uniqueidentifier,
    @TransactionReport_ID uniqueidentifier,
    @FilterType int,
    @Filter_ID uniqueidentifier,
    @TransactionType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [TransactionReportFilter] ([ID], [TransactionReport_ID], [FilterType], [Filter_ID], [TransactionType], [SecurityLevel], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @TransactionReport_ID, @FilterType, @Filter_ID, @TransactionType, @SecurityLevel, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [TransactionReportFilter] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertTransactionSettingsCommandActions]
    @TransactionSettings_ID uniqueidentifier,
    @CommandAction_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsCommandActions] ([TransactionSettings_ID], [CommandAction_ID])
    VALUES (@TransactionSettings_ID, @CommandAction_ID)
    SELECT [RowVersion] FROM [TransactionSettingsCommandActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [CommandAction_ID] = @CommandAction_ID
GO

CREATE PROCEDURE [InsertTransactionSettingsEmailActions]
    @TransactionSettings_ID uniqueidentifier,
    @EmailAction_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsEmailActions] ([TransactionSettings_ID], [EmailAction_ID])
    VALUES (@TransactionSettings_ID, @EmailAction_ID)
    SELECT [RowVersion] FROM [TransactionSettingsEmailActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [EmailAction_ID] = @EmailAction_ID
GO

CREATE PROCEDURE [InsertTransactionSettingsEscalations]
    @TransactionSettings_ID uniqueidentifier,
    @Escalation_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsEscalations] ([TransactionSettings_ID], [Escalation_ID])
    VALUES (@TransactionSettings_ID, @Escalation_ID)
    SELECT [RowVersion] FROM [TransactionSettingsEscalations] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [Escalation_ID] = @Escalation_ID
GO

CREATE PROCEDURE [InsertTransactionSettingsMapActions]
    @TransactionSettings_ID uniqueidentifier,
    @MapAction_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsMapActions] ([TransactionSettings_ID], [MapAction_ID])
    VALUES (@TransactionSettings_ID, @MapAction_ID)
    SELECT [RowVersion] FROM [TransactionSettingsMapActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [MapAction_ID] = @MapAction_ID
GO

CREATE PROCEDURE [InsertTransactionSettingsVideoActions]
    @TransactionSettings_ID uniqueidentifier,
    @VideoAction_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsVideoActions] ([TransactionSettings_ID], [VideoAction_ID])
    VALUES (@TransactionSettings_ID, @VideoAction_ID)
    SELECT [RowVersion] FROM [TransactionSettingsVideoActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [VideoAction_ID] = @VideoAction_ID
GO

CREATE PROCEDURE [InsertTransactionSettingsViewFilters]
    @TransactionSettings_ID uniqueidentifier,
    @ViewFilter_ID uniqueidentifier
AS
    INSERT INTO [TransactionSettingsViewFilters] ([TransactionSettings_ID], [ViewFilter_ID])
    VALUES (@TransactionSettings_ID, @ViewFilter_ID)
    SELECT [RowVersion] FROM [TransactionSettingsViewFilters] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [ViewFilter_ID] = @ViewFilter_ID
GO

CREATE PROCEDURE [InsertValvivioIdentity]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Password nvarchar(255),
    @RequiresPasswordReset bit,
    @Salt nvarchar(255)
AS
    INSERT INTO [ValvivioIdentity] ([ID], [Name], [Password], [RequiresPasswordReset], [Salt])
    VALUES (@ID, @Name, @Password, @RequiresPasswordReset, @Salt)
    SELECT [RowVersion] FROM [ValvivioIdentity] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertValvivioImage]
    @ID uniqueidentifier,
    @Contents varbinary(max),
    @Type int,
    @Extension int
AS
    INSERT INTO [ValvivioImage] ([ID], [Contents], [Type], [Extension])
    VALUES (@ID, @Contents, @Type, @Extension)
    SELECT [RowVersion] FROM [ValvivioImage] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertVisit]
    @ID uniqueidentifier,
    @Arrival datetime,
    @Departure datetime,
    @Status int,
    @Comment nvarchar(max)
AS
    INSERT INTO [Visit] ([ID], [Arrival], [Departure], [Status], [Comment])
    VALUES (@ID, @Arrival, @Departure, @Status, @Comment)
    SELECT [RowVersion] FROM [Visit] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertValvivioPrincipal]
    @ID uniqueidentifier,
    @Identity_Name nvarchar(50),
    @GivenName nvarchar(50),
    @Surname nvarchar(50),
    @Type int,
    @IdentityType int,
    @IdentitySID nvarchar(255),
    @Photo varbinary(max),
    @IsActive bit,
    @Deleted bit,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier
AS
    INSERT INTO [ValvivioPrincipal] ([ID], [Identity_Name], [GivenName], [Surname], [Type], [Identity_Type], [IdentitySID], [Photo], [IsActive], [Deleted], [LastUpdate], [LastUpdateBy])
    VALUES (@ID, @Identity_Name, @GivenName, @Surname, @Type, @IdentityType, @IdentitySID, @Photo, @IsActive, @Deleted, @LastUpdate, @LastUpdateBy)
    SELECT [RowVersion] FROM [ValvivioPrincipal] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertValvivioPrincipalPreferences]
    @ValvivioPrincipal_ID uniqueidentifier,
    @PreferencesXML varbinary(max),
    @StatusLayoutXML varbinary(max)
AS
    INSERT INTO [ValvivioPrincipalPreferences] ([ValvivioPrincipal_ID], [PreferencesXML], [StatusLayoutXML])
    VALUES (@ValvivioPrincipal_ID, @PreferencesXML, @StatusLayoutXML)
    SELECT [RowVersion] FROM [ValvivioPrincipalPreferences] WHERE [ValvivioPrincipal_ID] = @ValvivioPrincipal_ID
GO

CREATE PROCEDURE [InsertValvivioPrincipalRoles]
    @ValvivioPrincipal_ID uniqueidentifier,
    @Role nvarchar(50)
AS
    INSERT INTO [ValvivioPrincipalRoles] ([ValvivioPrincipal_ID], [Role])
    VALUES (@ValvivioPrincipal_ID, @Role)
    SELECT [RowVersion] FROM [ValvivioPrincipalRoles] WHERE [ValvivioPrincipal_ID] = @ValvivioPrincipal_ID AND [Role] = @Role
GO

CREATE PROCEDURE [InsertValvivioPrincipalWorkingSites]
    @ValvivioPrincipal_ID uniqueidentifier,
    @Site_ID uniqueidentifier
AS
    INSERT INTO [ValvivioPrincipalWorkingSites] ([ValvivioPrincipal_ID], [Site_ID])
    VALUES (@ValvivioPrincipal_ID, @Site_ID)
GO

CREATE PROCEDURE [InsertVideoDevice]
    @ID uniqueidentifier,
    @Name nvarchar(50),
    @Type int,
    @Host nvarchar(50),
    @Port int,
    @UserName nvarchar(50),
    @Password nvarchar(50),
    @Authentication int,
    @Settings varbinary(max),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit
AS
    INSERT INTO [VideoDevice] ([ID], [Name], [Type], [Host], [Port], [UserName], [Password], [Authentication], [Settings], [SecurityLevel], [LastUpdate], [LastUpdateBy], [Deleted])
    VALUES (@ID, @Name, @Type, @Host, @Port, @UserName, @Password, @Authentication, @Settings, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)
    SELECT [RowVersion] FROM [VideoDevice] WHERE [ID] = @ID
GO

CREATE PROCEDURE [InsertViewFilter]
    @ID uniqueidentifier,
    @Priority_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @Sound_ID uniqueidentifier,
    @TextColor nvarchar(50)
AS
    INSERT INTO [ViewFilter] ([ID], [Priority_ID], [TimeZone_ID], [Sound_ID], [TextColor])
    VALUES (@ID, @Priority_ID, @TimeZone_ID, @Sound_ID, @TextColor)
    SELECT [RowVersion] FROM [ViewFilter] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateACU]
    @Panel_ID uniqueidentifier,
    @PowerFailureOutput_ID uniqueidentifier,
    @InvalidCredentialOutput_ID uniqueidentifier,
    @KeypadDuressOutput_ID uniqueidentifier,
    @TamperOutput_ID uniqueidentifier,
    @PowerFailureDelay int,
    @GlobalIODoorHeldOpen bit,
    @GlobalIODoorAlarmTripped bit,
    @AntiPassback_ID uniqueidentifier,
    @Original_Panel_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ACU]
    SET [Panel_ID] = @Panel_ID,
        [PowerFailureOutput_ID] = @PowerFailureOutput_ID,
        [InvalidCredentialOutput_ID] = @InvalidCredentialOutput_ID,
        [KeypadDuressOutput_ID] = @KeypadDuressOutput_ID,
        [TamperOutput_ID] = @TamperOutput_ID,
        [PowerFailureDelay] = @PowerFailureDelay,
        [GlobalIODoorHeldOpen] = @GlobalIODoorHeldOpen,
        [GlobalIODoorAlarmTripped] = @GlobalIODoorAlarmTripped,
        [AntiPassback_ID] = @AntiPassback_ID
    WHERE [Panel_ID] = @Original_Panel_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ACU] WHERE [Panel_ID] = @Panel_ID
GO

CREATE PROCEDURE [UpdateADAgent]
    @CredentialType int,
    @CredentialProperty nvarchar(50),
    @OnCredentialChange int,
    @SiteProperty nvarchar(50),
    @SyncGroup nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ADAgent]
    SET [CredentialType] = @CredentialType,
        [CredentialProperty] = @CredentialProperty,
        [OnCredentialChange] = @OnCredentialChange,
        [SiteProperty] = @SiteProperty,
        [SyncGroup] = @SyncGroup,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ADAgent] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateAlarmWatch]
    @Delay int,
    @Email nvarchar(max),
    @Direction int,
    @ActiveOnly bit,
    @NotUsedReader bit,
    @IncludeReportSettings bit,
    @Panel_ID uniqueidentifier,
    @Input_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [AlarmWatch]
    SET [Delay] = @Delay,
        [Email] = @Email,
        [Direction] = @Direction,
        [ActiveOnly] = @ActiveOnly,
        [NotUsedReader] = @NotUsedReader,
        [IncludeReportSettings] = @IncludeReportSettings,
        [Panel_ID] = @Panel_ID,
        [Input_ID] = @Input_ID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [Site_ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [AlarmWatch] WHERE [Site_ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateAntiPassback]
    @AntiPassbackMode int,
    @AntiPassbackTimedMinutes int,
    @AntiPassbackGlobalExecutive bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [AntiPassback]
    SET [AntiPassbackMode] = @AntiPassbackMode,
        [AntiPassbackTimedMinutes] = @AntiPassbackTimedMinutes,
        [AntiPassbackGlobalExecutive] = @AntiPassbackGlobalExecutive
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [AntiPassback] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateAntiPassbackGroups]
    @AntiPassback_ID uniqueidentifier,
    @Group_ID uniqueidentifier,
    @Original_AntiPassback_ID uniqueidentifier,
    @Original_Group_ID uniqueidentifier
AS
    UPDATE [AntiPassbackGroups]
    SET [AntiPassback_ID] = @AntiPassback_ID,
        [Group_ID] = @Group_ID
    WHERE [AntiPassback_ID] = @Original_AntiPassback_ID AND [Group_ID] = @Original_Group_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [AntiPassbackGroups] WHERE [AntiPassback_ID] = @AntiPassback_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [UpdateApplicationContact]
    @Name nvarchar(50),
    @Address nvarchar(50),
    @City nvarchar(50),
    @Province nvarchar(50),
    @PostalCode nvarchar(50),
    @Country nvarchar(50),
    @ContactName nvarchar(50),
    @Telephone nvarchar(50),
    @Email nvarchar(255),
    @Fax nvarchar(50),
    @WebSite nvarchar(50),
    @IsRegistered bit,
    @DealerID int,
    @ClientID int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ApplicationContact]
    SET [Name] = @Name,
        [Address] = @Address,
        [City] = @City,
        [Province] = @Province,
        [PostalCode] = @PostalCode,
        [Country] = @Country,
        [ContactName] = @ContactName,
        [Telephone] = @Telephone,
        [Email] = @Email,
        [Fax] = @Fax,
        [WebSite] = @WebSite,
        [IsRegistered] = @IsRegistered,
        [ValvivioDealerID] = @DealerID,
        [ValvivioClientID] = @ClientID,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ApplicationContact] WHERE [ID] = @Original_ID
GO

-- The options of the client's Application Utilities page (DAL.Settings.Save).
CREATE PROCEDURE [UpdateApplicationSettings]
    @ForcedWorkingSites bit,
    @SiteNotesEnabled bit,
    @MiddleNameEnabled bit,
    @EnforcePeopleSiteEnrollment bit,
    @DuplicatePINSEnabled bit,
    @AutoGeneratePIN bit,
    @PasswordExpiration int,
    @AllowedLoginAttempts int,
    @ReducePhotosOverSize int,
    @ReducePhotosToSize int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ApplicationSettings]
    SET [ForcedWorkingSites] = @ForcedWorkingSites,
        [SiteNotesEnabled] = @SiteNotesEnabled,
        [MiddleNameEnabled] = @MiddleNameEnabled,
        [EnforcePeopleSiteEnrollment] = @EnforcePeopleSiteEnrollment,
        [DuplicatePINSEnabled] = @DuplicatePINSEnabled,
        [AutoGeneratePIN] = @AutoGeneratePIN,
        [PasswordExpiration] = @PasswordExpiration,
        [AllowedLoginAttempts] = @AllowedLoginAttempts,
        [ReducePhotosOverSize] = @ReducePhotosOverSize,
        [ReducePhotosToSize] = @ReducePhotosToSize,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ApplicationSettings] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateAuxiliaryOutput]
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @OffName nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [AuxiliaryOutput]
    SET [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [OffName] = @OffName,
        [Location] = @Location,
        [TimeZone_ID] = @TimeZone_ID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [AuxiliaryOutput] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateAvailableLicenses]
    @ID uniqueidentifier,
    @Owner_ID uniqueidentifier,
    @WorkStation nvarchar(255),
    @SoftwareName nvarchar(50),
    @DateAssigned datetime,
    @Original_ID uniqueidentifier
AS
    UPDATE [AvailableLicenses]
    SET [ID] = @ID,
        [Owner_ID] = @Owner_ID,
        [WorkStation] = @WorkStation,
        [SoftwareName] = @SoftwareName,
        [DateAssigned] = @DateAssigned
    WHERE [ID] = @Original_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [AvailableLicenses] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateBank]
    @Site_ID uniqueidentifier,
    @Name nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Bank]
    SET [Site_ID] = @Site_ID,
        [Name] = @Name,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Bank] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateBankFloors]
    @Bank_ID uniqueidentifier,
    @Floor_ID uniqueidentifier,
    @Original_Bank_ID uniqueidentifier,
    @Original_Floor_ID uniqueidentifier
AS
    UPDATE [BankFloors]
    SET [Bank_ID] = @Bank_ID,
        [Floor_ID] = @Floor_ID
    WHERE [Bank_ID] = @Original_Bank_ID AND [Floor_ID] = @Original_Floor_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [BankFloors] WHERE [Bank_ID] = @Bank_ID AND [Floor_ID] = @Floor_ID
GO

CREATE PROCEDURE [UpdateCamera]
    @VideoDevice_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(50),
    @Type int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Camera]
    SET [VideoDevice_ID] = @VideoDevice_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [Type] = @Type,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Camera] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateCommunicationServer]
    @Name nvarchar(50),
    @ListenPort int,
    @EncryptionLength int,
    @EncryptionKey nvarchar(64),
    @OutputFilePath nvarchar(255),
    @UDPRemoteHost nvarchar(50),
    @UDPRemotePort int,
    @UDPLocalHost nvarchar(50),
    @UDPLocalPort int,
    @KONEPrimaryHost nvarchar(50),
    @KONEPrimaryPort int,
    @KONEBackupHost nvarchar(50),
    @KONEBackupPort int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [CommunicationServers]
    SET [Name] = @Name,
        [ListenPort] = @ListenPort,
        [EncryptionLength] = @EncryptionLength,
        [EncryptionKey] = @EncryptionKey,
        [OutputFilePath] = @OutputFilePath,
        [UDPRemoteHost] = @UDPRemoteHost,
        [UDPRemotePort] = @UDPRemotePort,
        [UDPLocalHost] = @UDPLocalHost,
        [UDPLocalPort] = @UDPLocalPort,
        [KONEPrimaryHost] = @KONEPrimaryHost,
        [KONEPrimaryPort] = @KONEPrimaryPort,
        [KONEBackupHost] = @KONEBackupHost,
        [KONEBackupPort] = @KONEBackupPort,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [CommunicationServers] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateContact]
    @ID uniqueidentifier,
    @Person_ID uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_Person_ID uniqueidentifier
AS
    UPDATE [Contact]
    SET [ID] = @ID,
        [Person_ID] = @Person_ID
    WHERE [ID] = @Original_ID AND [Person_ID] = @Original_Person_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Contact] WHERE [ID] = @ID
GO

-- Setting @Deleted marks the credential deleted and takes it out of its sites and off its person.
CREATE PROCEDURE [UpdateCredential]
    @Number nvarchar(50),
    @HexNumber nvarchar(50),
    @EPlexHexNumber nvarchar(16),
    @PIN int,
    @Type int,
    @Name nvarchar(16),
    @RegistrationKey nvarchar(50),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Credential]
    SET [Number] = @Number,
        [HexNumber] = @HexNumber,
        [EPlexHexNumber] = @EPlexHexNumber,
        [PIN] = @PIN,
        [Type] = @Type,
        [Name] = @Name,
        [RegistrationKey] = @RegistrationKey,
        [IsActive] = @IsActive,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
    BEGIN
        IF @Deleted = 1
        BEGIN
            DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Original_ID
            DELETE FROM CredentialSettingsBySite WHERE Credential_ID = @Original_ID
            UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE() WHERE Credential_ID = @Original_ID AND Removed IS NULL
            DELETE FROM PersonCredentials WHERE Credential_ID = @Original_ID
        END
        SELECT [RowVersion] FROM [Credential] WHERE [ID] = @Original_ID
    END
GO

CREATE PROCEDURE [UpdateCredentialSettingsBySite]
    @IsTemporary bit,
    @LimitedUses int,
    @OriginalLimitedUses int,
    @ValidFrom datetime,
    @ValidTo datetime,
    @TemporaryGroup_ID uniqueidentifier,
    @CredentialNumber int,
    @Original_Site_ID uniqueidentifier,
    @Original_Credential_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [CredentialSettingsBySite]
    SET [IsTemporary] = @IsTemporary,
        [LimitedUses] = @LimitedUses,
        [OriginalLimitedUses] = @OriginalLimitedUses,
        [ValidFrom] = @ValidFrom,
        [ValidTo] = @ValidTo,
        [TemporaryGroup_ID] = @TemporaryGroup_ID,
        [CredentialNumber] = @CredentialNumber
    WHERE [Site_ID] = @Original_Site_ID AND [Credential_ID] = @Original_Credential_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [CredentialSettingsBySite] WHERE [Credential_ID] = @Original_Credential_ID AND [Site_ID] = @Original_Site_ID
GO

CREATE PROCEDURE [UpdateCredentialSiteGroups]
    @Credential_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Group_ID uniqueidentifier,
    @Original_Credential_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_Group_ID uniqueidentifier
AS
    UPDATE [CredentialSiteGroups]
    SET [Credential_ID] = @Credential_ID,
        [Site_ID] = @Site_ID,
        [Group_ID] = @Group_ID
    WHERE [Credential_ID] = @Original_Credential_ID AND [Site_ID] = @Original_Site_ID AND [Group_ID] = @Original_Group_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [CredentialSiteGroups] WHERE [Credential_ID] = @Credential_ID AND [Site_ID] = @Site_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [UpdateDeviceStatus]
    @Device_ID uniqueidentifier,
    @Status int,
    @TroubleStatus int,
    @ArmedStatus int,
    @ArmedStatusReason int,
    @DefaultArmedStatus int,
    @ArmedStatusUpdateOn datetime,
    @ArmedStatusUpdateBy uniqueidentifier,
    @BatteryStatus int,
    @SignalStrength int,
    @LockDownStatus int,
    @NetworkStatus int,
    @CommsErrorCount int,
    @LastPolled datetime,
    @Original_Device_ID uniqueidentifier,
    @TimedUnlock datetime,
    @Dirty bit
AS
    UPDATE [DeviceStatus]
    SET [Device_ID] = @Device_ID,
        [Status] = @Status,
        [TroubleStatus] = @TroubleStatus,
        [ArmedStatus] = @ArmedStatus,
        [ArmedStatusReason] = @ArmedStatusReason,
        [DefaultArmedStatus] = @DefaultArmedStatus,
        [ArmedStatusUpdateOn] = @ArmedStatusUpdateOn,
        [ArmedStatusUpdateBy] = @ArmedStatusUpdateBy,
        [BatteryStatus] = @BatteryStatus,
        [SignalStrength] = @SignalStrength,
        [LockDownStatus] = @LockDownStatus,
        [NetworkStatus] = @NetworkStatus,
        [CommsErrorCount] = @CommsErrorCount,
        [LastPolled] = @LastPolled,
        [TimedUnlock] = @TimedUnlock,
        [Dirty] = @Dirty
    WHERE [Device_ID] = @Original_Device_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [DeviceStatus] WHERE [Device_ID] = @Device_ID
GO

CREATE PROCEDURE [UpdateDeviceTransaction]
    @TransactionSettings_ID uniqueidentifier,
    @Device_ID uniqueidentifier,
    @DeviceType int,
    @Parent_ID uniqueidentifier,
    @TransactionType int,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [DeviceTransaction]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [Device_ID] = @Device_ID,
        [DeviceType] = @DeviceType,
        [Parent_ID] = @Parent_ID,
        [TransactionType] = @TransactionType
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [DeviceTransaction] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateDoor]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @AccessibilityDoorHeldOpenTime int,
    @AccessibilityRelayUnlockTime int,
    @DoorHeldOpenOutput_ID uniqueidentifier,
    @DoorHeldOpenTime int,
    @ForcedEntryOutput_ID uniqueidentifier,
    @OperationMode int,
    @RelayUnlockTime int,
    @DualCustodyTimeZone_ID uniqueidentifier,
    @DualCustodyTimeOut int,
    @DualCustodyOnMode int,
    @DualCustodyOffMode int,
    @ShuntOnly bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Door]
    SET [ID] = @ID,
        [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [TimeZone_ID] = @TimeZone_ID,
        [AccessibilityDoorHeldOpenTime] = @AccessibilityDoorHeldOpenTime,
        [AccessibilityRelayUnlockTime] = @AccessibilityRelayUnlockTime,
        [DoorHeldOpenOutput_ID] = @DoorHeldOpenOutput_ID,
        [DoorHeldOpenTime] = @DoorHeldOpenTime,
        [ForcedEntryOutput_ID] = @ForcedEntryOutput_ID,
        [OperationMode] = @OperationMode,
        [RelayUnlockTime] = @RelayUnlockTime,
        [DualCustodyTimeZone_ID] = @DualCustodyTimeZone_ID,
        [DualCustodyTimeOut] = @DualCustodyTimeOut,
        [DualCustodyOnMode] = @DualCustodyOnMode,
        [DualCustodyOffMode] = @DualCustodyOffMode,
        [ShuntOnly] = @ShuntOnly,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Door] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateDoorGroup]
    @Site_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [DoorGroup]
    SET [Site_ID] = @Site_ID,
        [Number] = @Number,
        [Name] = @Name,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [DoorGroup] WHERE [ID] = @Original_ID
GO
CREATE PROCEDURE [UpdateDoorGroupSchedule]
    @DoorGroup_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @TimeZoneOnMode int,
    @PassageMode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [DoorGroupSchedules]
    SET [TimeZoneOnMode] = @TimeZoneOnMode,
        [PassageMode] = @PassageMode,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [DoorGroup_ID] = @DoorGroup_ID AND [TimeZone_ID] = @TimeZone_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [DoorGroupSchedules] WHERE [DoorGroup_ID] = @DoorGroup_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [UpdateDoorReaders]
    @Door_ID uniqueidentifier,
    @Reader_ID uniqueidentifier,
    @Original_Door_ID uniqueidentifier,
    @Original_Reader_ID uniqueidentifier
AS
    UPDATE [DoorReaders]
    SET [Door_ID] = @Door_ID,
        [Reader_ID] = @Reader_ID
    WHERE [Door_ID] = @Original_Door_ID AND [Reader_ID] = @Original_Reader_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [DoorReaders] WHERE [Door_ID] = @Door_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [UpdateECU]
    @Panel_ID uniqueidentifier,
    @Bank_ID uniqueidentifier,
    @FloorSelectionTime int,
    @TelephoneSelectionTime int,
    @SubType int,
    @Kiosk int,
    @Floor_Number int,
    @Deleted bit,
    @Original_Panel_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ECU]
    SET [Panel_ID] = @Panel_ID,
        [Bank_ID] = @Bank_ID,
        [FloorSelectionTime] = @FloorSelectionTime,
        [TelephoneSelectionTime] = @TelephoneSelectionTime,
        [SubType] = @SubType,
        [Kiosk] = @Kiosk,
        [Floor_Number] = @Floor_Number,
        [Deleted] = @Deleted
    WHERE [Panel_ID] = @Original_Panel_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ECU] WHERE [Panel_ID] = @Panel_ID
GO

CREATE PROCEDURE [UpdateEmergencyContact]
    @ID uniqueidentifier,
    @ResponseInstruction_ID uniqueidentifier,
    @Number int,
    @Details nvarchar(255),
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [EmergencyContact]
    SET [ID] = @ID,
        [ResponseInstruction_ID] = @ResponseInstruction_ID,
        [Number] = @Number,
        [Details] = @Details
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [EmergencyContact] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateEPlexDoor]
    @DoorGroup_ID uniqueidentifier,
    @Gateway_ID uniqueidentifier,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @LockModel int,
    @IsWireless bit,
    @UnlockTime int,
    @DoorHeldOpenTime int,
    @BuzzerVolume int,
    @TamperCount int,
    @ShuntTimer int,
    @ManualPassageDuration int,
    @FunctionType int,
    @ZAC int,
    @MACAddress nvarchar(50),
    @AVRBootVersion nvarchar(10),
    @AVRVersion nvarchar(10),
    @EmberVersion nvarchar(10),
    @FirmwareVersion nvarchar(10),
    @BootVersion nvarchar(10),
    @TimeZone_ID uniqueidentifier,
    @P3Capability int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [EPlexDoor]
    SET [DoorGroup_ID] = @DoorGroup_ID,
        [Gateway_ID] = @Gateway_ID,
        [Name] = @Name,
        [Location] = @Location,
        [LockModel] = @LockModel,
        [IsWireless] = @IsWireless,
        [UnlockTime] = @UnlockTime,
        [DoorHeldOpenTime] = @DoorHeldOpenTime,
        [BuzzerVolume] = @BuzzerVolume,
        [TamperCount] = @TamperCount,
        [ShuntTimer] = @ShuntTimer,
        [ManualPassageDuration] = @ManualPassageDuration,
        [FunctionType] = @FunctionType,
        [ZAC] = @ZAC,
        [MACAddress] = @MACAddress,
        [AVRBootVersion] = @AVRBootVersion,
        [AVRVersion] = @AVRVersion,
        [EmberVersion] = @EmberVersion,
        [FirmwareVersion] = @FirmwareVersion,
        [BootVersion] = @BootVersion,
        [TimeZone_ID] = @TimeZone_ID,
        [P3Capability] = @P3Capability,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [EPlexDoor] WHERE [ID] = @Original_ID
GO

-- JoinEPlexPresent3Groups sets its update command text to "EPlexPresent3Groups", the
-- table's name; this is the procedure that command stands for.
CREATE PROCEDURE [UpdateEPlexPresent3Groups]
    @Door_ID uniqueidentifier,
    @Group_ID uniqueidentifier,
    @Original_Door_ID uniqueidentifier,
    @Original_Group_ID uniqueidentifier
AS
    UPDATE [EPlexPresent3Groups]
    SET [Door_ID] = @Door_ID,
        [Group_ID] = @Group_ID
    WHERE [Door_ID] = @Original_Door_ID AND [Group_ID] = @Original_Group_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [EPlexPresent3Groups] WHERE [Door_ID] = @Door_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [UpdateEscalationOutputs]
    @Escalation_ID uniqueidentifier,
    @AuxiliaryOutput_ID uniqueidentifier,
    @Original_Escalation_ID uniqueidentifier,
    @Original_AuxiliaryOutput_ID uniqueidentifier
AS
    UPDATE [EscalationOutputs]
    SET [Escalation_ID] = @Escalation_ID,
        [AuxiliaryOutput_ID] = @AuxiliaryOutput_ID
    WHERE [Escalation_ID] = @Original_Escalation_ID AND [AuxiliaryOutput_ID] = @Original_AuxiliaryOutput_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [EscalationOutputs] WHERE [Escalation_ID] = @Escalation_ID AND [AuxiliaryOutput_ID] = @AuxiliaryOutput_ID
GO

CREATE PROCEDURE [UpdateFailedLoginAttempts]
    @UserName nvarchar(50),
    @NumberOfAttempts int,
    @LastLockedOut datetime
AS
    UPDATE [FailedLoginAttempts]
    SET [NumberOfAttempts] = @NumberOfAttempts,
        [LastLockedOut] = @LastLockedOut
    WHERE [UserName] = @UserName
GO

CREATE PROCEDURE [UpdateFirstPersonIn]
    @TimeZone_ID uniqueidentifier,
    @Reader_ID uniqueidentifier,
    @Original_TimeZone_ID uniqueidentifier,
    @Original_Reader_ID uniqueidentifier
AS
    UPDATE [FirstPersonIn]
    SET [TimeZone_ID] = @TimeZone_ID,
        [Reader_ID] = @Reader_ID
    WHERE [TimeZone_ID] = @Original_TimeZone_ID AND [Reader_ID] = @Original_Reader_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [FirstPersonIn] WHERE [TimeZone_ID] = @TimeZone_ID AND [Reader_ID] = @Reader_ID
GO

CREATE PROCEDURE [UpdateFloor]
    @ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @PhysicalFloorNumber int,
    @DestinationFrontOnMode bit,
    @DestinationRearOnMode bit,
    @DestinationFrontOffMode bit,
    @DestinationRearOffMode bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Floor]
    SET [ID] = @ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [TimeZone_ID] = @TimeZone_ID,
        [PhysicalFloorNumber] = @PhysicalFloorNumber,
        [DestinationFrontOnMode] = @DestinationFrontOnMode,
        [DestinationRearOnMode] = @DestinationRearOnMode,
        [DestinationFrontOffMode] = @DestinationFrontOffMode,
        [DestinationRearOffMode] = @DestinationRearOffMode,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Floor] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateGateway]
    @Name nvarchar(50),
    @Location nvarchar(255),
    @MACAddress nvarchar(50),
    @Channels int,
    @ServerName nvarchar(50),
    @ServerIP nvarchar(50),
    @ConnectionType int,
    @DHCP bit,
    @IsGateway bit,
    @IPAddress nvarchar(50),
    @SubnetMask nvarchar(50),
    @DNSServer nvarchar(50),
    @DefaultGateway nvarchar(50),
    @AVRBootVersion nvarchar(10),
    @AVRVersion nvarchar(10),
    @EmberVersion nvarchar(10),
    @ControllerVersion nvarchar(10),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Gateway]
    SET [Name] = @Name,
        [Location] = @Location,
        [MACAddress] = @MACAddress,
        [Channels] = @Channels,
        [ServerName] = @ServerName,
        [ServerIP] = @ServerIP,
        [ConnectionType] = @ConnectionType,
        [DHCP] = @DHCP,
        [IsGateway] = @IsGateway,
        [IPAddress] = @IPAddress,
        [SubnetMask] = @SubnetMask,
        [DNSServer] = @DNSServer,
        [DefaultGateway] = @DefaultGateway,
        [AVRBootVersion] = @AVRBootVersion,
        [AVRVersion] = @AVRVersion,
        [EmberVersion] = @EmberVersion,
        [ControllerVersion] = @ControllerVersion,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Gateway] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateGroup]
    @Number int,
    @IsVisitor bit,
    @Name nvarchar(50),
    @Active bit,
    @IsEPlex bit,
    @IntrusionUserNumber int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Group]
    SET [Number] = @Number,
        [IsVisitor] = @IsVisitor,
        [Name] = @Name,
        [Active] = @Active,
        [IsEPlex] = @IsEPlex,
        [IntrusionUserNumber] = @IntrusionUserNumber,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Group] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateImageLookup]
    @Default bit,
    @Original_ObjectID uniqueidentifier,
    @Original_ValvivioImage_ID uniqueidentifier
AS
    UPDATE [ImageLookup]
    SET [Default] = @Default
    WHERE [ObjectID] = @Original_ObjectID AND [ValvivioImage_ID] = @Original_ValvivioImage_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ImageLookup] WHERE [ObjectID] = @Original_ObjectID AND [ValvivioImage_ID] = @Original_ValvivioImage_ID
GO

CREATE PROCEDURE [UpdateInput]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @TimeZone_ID uniqueidentifier,
    @Mode int,
    @AssignedOutput_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Input]
    SET [ID] = @ID,
        [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [TimeZone_ID] = @TimeZone_ID,
        [Mode] = @Mode,
        [AssignedOutput_ID] = @AssignedOutput_ID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Input] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateIntrusionArea]
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IntrusionArea]
    SET [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [IsActive] = @IsActive,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IntrusionArea] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateIntrusionPartition]
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IntrusionPartition]
    SET [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IntrusionPartition] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateIntrusionUser]
    @Name nvarchar(50),
    @Number int,
    @PIN int,
    @Description nvarchar(255),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IntrusionUser]
    SET [Name] = @Name,
        [Number] = @Number,
        [PIN] = @PIN,
        [Description] = @Description,
        [IsActive] = @IsActive,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IntrusionUser] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateIntrusionZone]
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @IsActive bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IntrusionZone]
    SET [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [IsActive] = @IsActive,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IntrusionZone] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateIOCB]
    @ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Number int,
    @Name nvarchar(50),
    @Location nvarchar(255),
    @Timer int,
    @Type int,
    @TimeZone_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IOCB]
    SET [ID] = @ID,
        [Panel_ID] = @Panel_ID,
        [Number] = @Number,
        [Name] = @Name,
        [Location] = @Location,
        [Timer] = @Timer,
        [Type] = @Type,
        [TimeZone_ID] = @TimeZone_ID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IOCB] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdateIOCBRule]
    @Panel_ID uniqueidentifier,
    @PrimaryInput_ID uniqueidentifier,
    @InputOperator int,
    @SecondaryInput_ID uniqueidentifier,
    @Output_ID uniqueidentifier,
    @Mode int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IOCBRule]
    SET [Panel_ID] = @Panel_ID,
        [PrimaryInput_ID] = @PrimaryInput_ID,
        [InputOperator] = @InputOperator,
        [SecondaryInput_ID] = @SecondaryInput_ID,
        [Output_ID] = @Output_ID,
        [Mode] = @Mode,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IOCBRule] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateIORule]
    @Panel_ID uniqueidentifier,
    @Input_ID uniqueidentifier,
    @OutputPanel_ID uniqueidentifier,
    @Output_ID uniqueidentifier,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [IORule]
    SET [Panel_ID] = @Panel_ID,
        [Input_ID] = @Input_ID,
        [OutputPanel_ID] = @OutputPanel_ID,
        [Output_ID] = @Output_ID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [IORule] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateLicense]
    @LicenseValue nvarchar(50),
    @IsRegistered bit,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [License]
    SET [LicenseValue] = @LicenseValue,
        [IsRegistered] = @IsRegistered,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [License] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateLoggingReason]
    @Reason nvarchar(50),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [LoggingReason]
    SET [Reason] = @Reason,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [LoggingReason] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateMap]
    @Site_ID uniqueidentifier,
    @Name nvarchar(50),
    @Contents varbinary(max),
    @Height decimal(18,4),
    @Width decimal(18,4),
    @BackgroundImage uniqueidentifier,
    @ResizeDynamicContentToFit bit,
    @CardTemplateType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Template]
    SET [Site_ID] = @Site_ID,
        [Name] = @Name,
        [Contents] = @Contents,
        [Height] = @Height,
        [Width] = @Width,
        [BackgroundImage] = @BackgroundImage,
        [ResizeDynamicContentToFit] = @ResizeDynamicContentToFit,
        [CardTemplateType] = @CardTemplateType,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Template] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateMasterHoliday]
    @IsMaster bit,
    @Name nvarchar(50),
    @HolidayDate datetime,
    @RecurrenceMode int,
    @RecurrenceMonth int,
    @RecurrenceWeek int,
    @RecurrenceDay int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Holiday]
    SET [IsMaster] = @IsMaster,
        [Name] = @Name,
        [HolidayDate] = @HolidayDate,
        [RecurrenceMode] = @RecurrenceMode,
        [RecurrenceMonth] = @RecurrenceMonth,
        [RecurrenceWeek] = @RecurrenceWeek,
        [RecurrenceDay] = @RecurrenceDay,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Holiday] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateOptionalField]
    @Name nvarchar(50),
    @Type nvarchar(50),
    @IsGlobal bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [OptionalField]
    SET [Name] = @Name,
        [Type] = @Type,
        [IsGlobal] = @IsGlobal,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [OptionalField] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdatePanel]
    @ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Type int,
    @Name nvarchar(50),
    @Number int,
    @Location nvarchar(255),
    @FirmwareVersion nvarchar(10),
    @OldPassword nvarchar(8),
    @Password nvarchar(8),
    @RegionalTimeZone nvarchar(50),
    @SerialNumber nvarchar(50),
    @CommsType int,
    @CommsBaudRate int,
    @CommsFailoverIPAddress nvarchar(50),
    @CommsIPAddress nvarchar(50),
    @CommsLocation uniqueidentifier,
    @CommsMasterPanel_ID uniqueidentifier,
    @CommsPort int,
    @CommsReceiverIPAddress nvarchar(50),
    @AccountNumber int,
    @ReaderJumpers int,
    @IOCBComms bit,
    @CardCountdown bit,
    @LockdownLED bit,
    @ReaderLED bit,
    @ExtendedEntryRelay bit,
    @CardLockoutSkip bit,
    @SupervisionMode int,
    @ExtendedMemory bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Panel]
    SET [ID] = @ID,
        [Site_ID] = @Site_ID,
        [Type] = @Type,
        [Name] = @Name,
        [Number] = @Number,
        [Location] = @Location,
        [FirmwareVersion] = @FirmwareVersion,
        [OldPassword] = @OldPassword,
        [Password] = @Password,
        [RegionalTimeZone] = @RegionalTimeZone,
        [SerialNumber] = @SerialNumber,
        [CommsType] = @CommsType,
        [CommsBaudRate] = @CommsBaudRate,
        [CommsFailoverIPAddress] = @CommsFailoverIPAddress,
        [CommsIPAddress] = @CommsIPAddress,
        [CommsLocation] = @CommsLocation,
        [CommsMasterPanel_ID] = @CommsMasterPanel_ID,
        [CommsPort] = @CommsPort,
        [CommsReceiverIPAddress] = @CommsReceiverIPAddress,
        [AccountNumber] = @AccountNumber,
        [ReaderJumpers] = @ReaderJumpers,
        [IOCBComms] = @IOCBComms,
        [CardCountdown] = @CardCountdown,
        [LockdownLED] = @LockdownLED,
        [ReaderLED] = @ReaderLED,
        [ExtendedEntryRelay] = @ExtendedEntryRelay,
        [CardLockoutSkip] = @CardLockoutSkip,
        [SupervisionMode] = @SupervisionMode,
        [ExtendedMemory] = @ExtendedMemory,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Panel] WHERE [ID] = @ID
GO

CREATE PROCEDURE [UpdatePerson]
    @GivenName nvarchar(50),
    @MiddleName nvarchar(50),
    @Surname nvarchar(50),
    @PersonType_ID uniqueidentifier,
    @Accessibility bit,
    @IsActive bit,
    @Comment varbinary(max),
    @Email nvarchar(255),
    @SID nvarchar(50),
    @ADLinked bit,
    @CustomID nvarchar(255),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Person]
    SET [GivenName] = @GivenName,
        [MiddleName] = @MiddleName,
        [Surname] = @Surname,
        [PersonType_ID] = @PersonType_ID,
        [Accessibility] = @Accessibility,
        [IsActive] = @IsActive,
        [Comment] = @Comment,
        [Email] = @Email,
        [SID] = @SID,
        [ADLinked] = @ADLinked,
        [CustomID] = @CustomID,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Person] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateScheduledTask]
    @Name nvarchar(50),
    @Type int,
    @RunTime int,
    @RunDays int,
    @Email nvarchar(max),
    @TransactionReport_ID uniqueidentifier,
    @ReportFormat int,
    @DeleteDays int,
    @PurgeEventsDays int,
    @PurgeLogsDays int,
    @PurgeVisitsDays int,
    @CompressDatabase bit,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ScheduledTask]
    SET [Name] = @Name,
        [Type] = @Type,
        [RunTime] = @RunTime,
        [RunDays] = @RunDays,
        [Email] = @Email,
        [TransactionReport_ID] = @TransactionReport_ID,
        [ReportFormat] = @ReportFormat,
        [DeleteDays] = @DeleteDays,
        [PurgeEventsDays] = @PurgeEventsDays,
        [PurgeLogsDays] = @PurgeLogsDays,
        [PurgeVisitsDays] = @PurgeVisitsDays,
        [CompressDatabase] = @CompressDatabase,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ScheduledTask] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateValvivioImage]
    @Contents varbinary(max),
    @Type int,
    @Extension int,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ValvivioImage]
    SET [Contents] = @Contents,
        [Type] = @Type,
        [Extension] = @Extension
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ValvivioImage] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateVisit]
    @Arrival datetime,
    @Departure datetime,
    @Status int,
    @Comment nvarchar(max),
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Visit]
    SET [Arrival] = @Arrival,
        [Departure] = @Departure,
        [Status] = @Status,
        [Comment] = @Comment
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Visit] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdatePersonCredentialsHistory]
    @Person_ID uniqueidentifier,
    @Credential_ID uniqueidentifier,
    @Assigned datetime,
    @Removed datetime,
    @Original_Person_ID uniqueidentifier,
    @Original_Credential_ID uniqueidentifier,
    @Original_Assigned datetime
AS
    UPDATE [PersonCredentialsHistory]
    SET [Person_ID] = @Person_ID,
        [Credential_ID] = @Credential_ID,
        [Assigned] = @Assigned,
        [Removed] = @Removed
    WHERE [Person_ID] = @Original_Person_ID AND [Credential_ID] = @Original_Credential_ID AND [Assigned] = @Original_Assigned
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [PersonCredentialsHistory] WHERE [Person_ID] = @Person_ID AND [Credential_ID] = @Credential_ID AND [Assigned] = @Assigned
GO

-- A NULL @Original_RowVersion (a new row retried as an update) skips the concurrency check.
CREATE PROCEDURE [UpdatePersonOptionalFields]
    @Person_ID uniqueidentifier,
    @OptionalField_ID uniqueidentifier,
    @Site_ID uniqueidentifier,
    @Value nvarchar(100),
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [PersonOptionalFields]
    SET [Person_ID] = @Person_ID,
        [OptionalField_ID] = @OptionalField_ID,
        [Site_ID] = @Site_ID,
        [Value] = @Value
    WHERE [ID] = @Original_ID AND (@Original_RowVersion IS NULL OR [RowVersion] = @Original_RowVersion)
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [PersonOptionalFields] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdatePersonSettingsBySite]
    @IntrusionUserNumber int,
    @Original_Person_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [PersonSettingsBySite]
    SET [IntrusionUserNumber] = @IntrusionUserNumber
    WHERE [Person_ID] = @Original_Person_ID AND [Site_ID] = @Original_Site_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [PersonSettingsBySite] WHERE [Person_ID] = @Original_Person_ID AND [Site_ID] = @Original_Site_ID
GO

CREATE PROCEDURE [UpdatePersonType]
    @Name nvarchar(50),
    @IsVisitor bit,
    @EPlexPersonType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [PersonType]
    SET [Name] = @Name,
        [IsVisitor] = @IsVisitor,
        [EPlexPersonType] = @EPlexPersonType,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [PersonType] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdatePresent3TimeZones]
    @Present3_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @Original_Present3_ID uniqueidentifier,
    @Original_TimeZone_ID uniqueidentifier
AS
    UPDATE [Present3TimeZones]
    SET [Present3_ID] = @Present3_ID,
        [TimeZone_ID] = @TimeZone_ID
    WHERE [Present3_ID] = @Original_Present3_ID AND [TimeZone_ID] = @Original_TimeZone_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Present3TimeZones] WHERE [Present3_ID] = @Present3_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [UpdateResponseInstructionContacts]
    @ResponseInstruction_ID uniqueidentifier,
    @Contact_ID uniqueidentifier,
    @Original_ResponseInstruction_ID uniqueidentifier,
    @Original_Contact_ID uniqueidentifier
AS
    UPDATE [ResponseInstructionContacts]
    SET [ResponseInstruction_ID] = @ResponseInstruction_ID,
        [Contact_ID] = @Contact_ID
    WHERE [ResponseInstruction_ID] = @Original_ResponseInstruction_ID AND [Contact_ID] = @Original_Contact_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ResponseInstructionContacts] WHERE [ResponseInstruction_ID] = @ResponseInstruction_ID AND [Contact_ID] = @Contact_ID
GO

CREATE PROCEDURE [UpdateSchedule]
    @MondayStart datetime,
    @MondayStop datetime,
    @TuesdayStart datetime,
    @TuesdayStop datetime,
    @WednesdayStart datetime,
    @WednesdayStop datetime,
    @ThursdayStart datetime,
    @ThursdayStop datetime,
    @FridayStart datetime,
    @FridayStop datetime,
    @SaturdayStart datetime,
    @SaturdayStop datetime,
    @SundayStart datetime,
    @SundayStop datetime,
    @Holiday1Start datetime,
    @Holiday1Stop datetime,
    @Holiday2Start datetime,
    @Holiday2Stop datetime,
    @Holiday3Start datetime,
    @Holiday3Stop datetime,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8),
    @IsDefaultOffSchedule bit,
    @Deleted bit
AS
    UPDATE [Schedule]
    SET [MondayStart] = @MondayStart,
        [MondayStop] = @MondayStop,
        [TuesdayStart] = @TuesdayStart,
        [TuesdayStop] = @TuesdayStop,
        [WednesdayStart] = @WednesdayStart,
        [WednesdayStop] = @WednesdayStop,
        [ThursdayStart] = @ThursdayStart,
        [ThursdayStop] = @ThursdayStop,
        [FridayStart] = @FridayStart,
        [FridayStop] = @FridayStop,
        [SaturdayStart] = @SaturdayStart,
        [SaturdayStop] = @SaturdayStop,
        [SundayStart] = @SundayStart,
        [SundayStop] = @SundayStop,
        [Holiday1Start] = @Holiday1Start,
        [Holiday1Stop] = @Holiday1Stop,
        [Holiday2Start] = @Holiday2Start,
        [Holiday2Stop] = @Holiday2Stop,
        [Holiday3Start] = @Holiday3Start,
        [Holiday3Stop] = @Holiday3Stop,
        [IsDefaultOffSchedule] = @IsDefaultOffSchedule,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Schedule] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateServerPackage]
    @Site_ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Type int,
    @AccessType_ID uniqueidentifier,
    @Status int,
    @DateCreated datetime,
    @DateCompleted datetime,
    @Package nvarchar(4000),
    @RequestedAction int,
    @PackageError nvarchar(255),
    @MemoryLocation nvarchar(40),
    @MemoryBank int,
    @Answer nvarchar(500),
    @MemoryAmount int,
    @Original_ID uniqueidentifier
AS
    UPDATE [ServerPackage]
    SET [Site_ID] = @Site_ID,
        [Panel_ID] = @Panel_ID,
        [Type] = @Type,
        [AccessType_ID] = @AccessType_ID,
        [Status] = @Status,
        [DateCreated] = @DateCreated,
        [DateCompleted] = @DateCompleted,
        [Package] = @Package,
        [RequestedAction] = @RequestedAction,
        [PackageError] = @PackageError,
        [MemoryLocation] = @MemoryLocation,
        [MemoryBank] = @MemoryBank,
        [Answer] = @Answer,
        [MemoryAmount] = @MemoryAmount
    WHERE [ID] = @Original_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ServerPackage] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateSite]
    @Name nvarchar(100),
    @Description nvarchar(255),
    @PollingSuspended bit,
    @AutoUpdate bit,
    @DefaultTimeZone_ID uniqueidentifier,
    @ADAgent bit,
    @ExtendedMemory bit,
    @ResetAntiPassbackTime int,
    @EPlexMasterPIN int,
    @CardNumber nvarchar(50),
    @EPlexHexNumber nvarchar(50),
    @CustomID nvarchar(255),
    @SiteNotes nvarchar(500),
    @DefaultCredentialType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [Site]
    SET [Name] = @Name,
        [Description] = @Description,
        [PollingSuspended] = @PollingSuspended,
        [AutoUpdate] = @AutoUpdate,
        [DefaultTimeZone_ID] = @DefaultTimeZone_ID,
        [ADAgent] = @ADAgent,
        [ExtendedMemory] = @ExtendedMemory,
        [ResetAntiPassbackTime] = @ResetAntiPassbackTime,
        [EPlexMasterPIN] = @EPlexMasterPIN,
        [CardNumber] = @CardNumber,
        [EPlexHexNumber] = @EPlexHexNumber,
        [CustomID] = @CustomID,
        [SiteNotes] = @SiteNotes,
        [DefaultCredentialType] = @DefaultCredentialType,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [Site] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateSiteGroups]
    @Site_ID uniqueidentifier,
    @Group_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_Group_ID uniqueidentifier
AS
    UPDATE [SiteGroups]
    SET [Site_ID] = @Site_ID,
        [Group_ID] = @Group_ID
    WHERE [Site_ID] = @Original_Site_ID AND [Group_ID] = @Original_Group_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SiteGroups] WHERE [Site_ID] = @Site_ID AND [Group_ID] = @Group_ID
GO

CREATE PROCEDURE [UpdateSiteHolidays]
    @Site_ID uniqueidentifier,
    @Holiday_ID uniqueidentifier,
    @HolidayType int,
    @Original_Site_ID uniqueidentifier,
    @Original_Holiday_ID uniqueidentifier,
    @IncludeInEPlex bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [SiteHolidays]
    SET [Site_ID] = @Site_ID,
        [Holiday_ID] = @Holiday_ID,
        [HolidayType] = @HolidayType,
        [IncludeInEPlex] = @IncludeInEPlex,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [Site_ID] = @Original_Site_ID AND [Holiday_ID] = @Original_Holiday_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SiteHolidays] WHERE [Site_ID] = @Site_ID AND [Holiday_ID] = @Holiday_ID
GO

CREATE PROCEDURE [UpdateSiteOptionalFields]
    @Site_ID uniqueidentifier,
    @OptionalField_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_OptionalField_ID uniqueidentifier
AS
    UPDATE [SiteOptionalFields]
    SET [Site_ID] = @Site_ID,
        [OptionalField_ID] = @OptionalField_ID
    WHERE [Site_ID] = @Original_Site_ID AND [OptionalField_ID] = @Original_OptionalField_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SiteOptionalFields] WHERE [Site_ID] = @Site_ID AND [OptionalField_ID] = @OptionalField_ID
GO

CREATE PROCEDURE [UpdateSiteTimeZones]
    @Site_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_TimeZone_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [SiteTimeZones]
    SET [Site_ID] = @Site_ID,
        [TimeZone_ID] = @TimeZone_ID
    WHERE [Site_ID] = @Original_Site_ID AND [TimeZone_ID] = @Original_TimeZone_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SiteTimeZones] WHERE [Site_ID] = @Site_ID AND [TimeZone_ID] = @TimeZone_ID
GO

CREATE PROCEDURE [UpdateSiteVideoDevices]
    @Site_ID uniqueidentifier,
    @VideoDevice_ID uniqueidentifier,
    @Original_Site_ID uniqueidentifier,
    @Original_VideoDevice_ID uniqueidentifier
AS
    UPDATE [SiteVideoDevices]
    SET [Site_ID] = @Site_ID,
        [VideoDevice_ID] = @VideoDevice_ID
    WHERE [Site_ID] = @Original_Site_ID AND [VideoDevice_ID] = @Original_VideoDevice_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SiteVideoDevices] WHERE [Site_ID] = @Site_ID AND [VideoDevice_ID] = @VideoDevice_ID
GO

CREATE PROCEDURE [UpdateSMTP]
    @Host nvarchar(50),
    @From nvarchar(255),
    @MailUser nvarchar(50),
    @Password nvarchar(50),
    @TimeOut int,
    @AuthenticationType int,
    @Port int,
    @EnableSSL bit,
    @UseNonDefaultCredentials bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [SMTP]
    SET [Host] = @Host,
        [From] = @From,
        [MailUser] = @MailUser,
        [Password] = @Password,
        [TimeOut] = @TimeOut,
        [AuthenticationType] = @AuthenticationType,
        [Port] = @Port,
        [EnableSSL] = @EnableSSL,
        [UseNonDefaultCredentials] = @UseNonDefaultCredentials,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [SMTP] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateSoftwareConnections]
    @PrincipalID uniqueidentifier,
    @MachineName nvarchar(50),
    @PrincipalName nvarchar(255),
    @LastSeen datetime,
    @LastLogIn datetime,
    @SoftwareVersion nvarchar(50),
    @SoftwareName nvarchar(50)
AS
    UPDATE [SoftwareConnections]
    SET [PrincipalName] = @PrincipalName,
        [LastSeen] = @LastSeen,
        [LastLogIn] = @LastLogIn,
        [SoftwareVersion] = @SoftwareVersion
    WHERE [PrincipalID] = @PrincipalID AND [MachineName] = @MachineName AND [SoftwareName] = @SoftwareName
GO

CREATE PROCEDURE [UpdateTimeZone]
    @Name nvarchar(50),
    @Type int,
    @GlobalMessage bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [TimeZone]
    SET [Name] = @Name,
        [Type] = @Type,
        [GlobalMessage] = @GlobalMessage,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TimeZone] WHERE [ID] = @Original_ID
GO
CREATE PROCEDURE [UpdateTimeZoneStatus]
    @TimeZone_ID uniqueidentifier,
    @Panel_ID uniqueidentifier,
    @Status bit
AS
    UPDATE [TimeZoneStatus]
    SET [Status] = @Status
    WHERE [TimeZone_ID] = @TimeZone_ID AND [Panel_ID] = @Panel_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TimeZoneStatus] WHERE [TimeZone_ID] = @TimeZone_ID AND [Panel_ID] = @Panel_ID
GO

CREATE PROCEDURE [UpdateTotalPeopleByHourReport]
    @Email nvarchar(max),
    @Active bit,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [TotalPeopleByHourReport]
    SET [Email] = @Email,
        [Active] = @Active,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [Site_ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TotalPeopleByHourReport] WHERE [Site_ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateTransactionReportFilter]
    @TransactionReport_ID uniqueidentifier,
    @FilterType int,
    @Filter_ID uniqueidentifier,
    @TransactionType int,
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier
AS
    UPDATE [TransactionReportFilter]
    SET [TransactionReport_ID] = @TransactionReport_ID,
        [FilterType] = @FilterType,
        [Filter_ID] = @Filter_ID,
        [TransactionType] = @TransactionType,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionReportFilter] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsCommandActions]
    @TransactionSettings_ID uniqueidentifier,
    @CommandAction_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_CommandAction_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsCommandActions]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [CommandAction_ID] = @CommandAction_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [CommandAction_ID] = @Original_CommandAction_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsCommandActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [CommandAction_ID] = @CommandAction_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsEmailActions]
    @TransactionSettings_ID uniqueidentifier,
    @EmailAction_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_EmailAction_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsEmailActions]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [EmailAction_ID] = @EmailAction_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [EmailAction_ID] = @Original_EmailAction_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsEmailActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [EmailAction_ID] = @EmailAction_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsEscalations]
    @TransactionSettings_ID uniqueidentifier,
    @Escalation_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_Escalation_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsEscalations]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [Escalation_ID] = @Escalation_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [Escalation_ID] = @Original_Escalation_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsEscalations] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [Escalation_ID] = @Escalation_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsMapActions]
    @TransactionSettings_ID uniqueidentifier,
    @MapAction_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_MapAction_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsMapActions]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [MapAction_ID] = @MapAction_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [MapAction_ID] = @Original_MapAction_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsMapActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [MapAction_ID] = @MapAction_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsVideoActions]
    @TransactionSettings_ID uniqueidentifier,
    @VideoAction_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_VideoAction_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsVideoActions]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [VideoAction_ID] = @VideoAction_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [VideoAction_ID] = @Original_VideoAction_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsVideoActions] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [VideoAction_ID] = @VideoAction_ID
GO

CREATE PROCEDURE [UpdateTransactionSettingsViewFilters]
    @TransactionSettings_ID uniqueidentifier,
    @ViewFilter_ID uniqueidentifier,
    @Original_TransactionSettings_ID uniqueidentifier,
    @Original_ViewFilter_ID uniqueidentifier
AS
    UPDATE [TransactionSettingsViewFilters]
    SET [TransactionSettings_ID] = @TransactionSettings_ID,
        [ViewFilter_ID] = @ViewFilter_ID
    WHERE [TransactionSettings_ID] = @Original_TransactionSettings_ID AND [ViewFilter_ID] = @Original_ViewFilter_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [TransactionSettingsViewFilters] WHERE [TransactionSettings_ID] = @TransactionSettings_ID AND [ViewFilter_ID] = @ViewFilter_ID
GO

CREATE PROCEDURE [UpdateValvivioIdentity]
    @RequiresPasswordReset bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ValvivioIdentity]
    SET [RequiresPasswordReset] = @RequiresPasswordReset
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ValvivioIdentity] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateValvivioPrincipal]
    @Identity_Name nvarchar(50),
    @GivenName nvarchar(50),
    @Surname nvarchar(50),
    @Type int,
    @IdentityType int,
    @IdentitySID nvarchar(255),
    @Photo varbinary(max),
    @IsActive bit,
    @Deleted bit,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ValvivioPrincipal]
    SET [Identity_Name] = @Identity_Name,
        [GivenName] = @GivenName,
        [Surname] = @Surname,
        [Type] = @Type,
        [Identity_Type] = @IdentityType,
        [IdentitySID] = @IdentitySID,
        [Photo] = @Photo,
        [IsActive] = @IsActive,
        [Deleted] = @Deleted,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ValvivioPrincipal] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateValvivioPrincipalPreferences]
    @PreferencesXML varbinary(max),
    @StatusLayoutXML varbinary(max),
    @Original_ValvivioPrincipal_ID uniqueidentifier
AS
    UPDATE [ValvivioPrincipalPreferences]
    SET [PreferencesXML] = @PreferencesXML,
        [StatusLayoutXML] = @StatusLayoutXML
    WHERE [ValvivioPrincipal_ID] = @Original_ValvivioPrincipal_ID
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ValvivioPrincipalPreferences] WHERE [ValvivioPrincipal_ID] = @Original_ValvivioPrincipal_ID
GO

CREATE PROCEDURE [UpdateVideoDevice]
    @Name nvarchar(50),
    @Type int,
    @Host nvarchar(50),
    @Port int,
    @UserName nvarchar(50),
    @Password nvarchar(50),
    @Authentication int,
    @Settings varbinary(max),
    @SecurityLevel int,
    @LastUpdate datetime,
    @LastUpdateBy uniqueidentifier,
    @Deleted bit,
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [VideoDevice]
    SET [Name] = @Name,
        [Type] = @Type,
        [Host] = @Host,
        [Port] = @Port,
        [UserName] = @UserName,
        [Password] = @Password,
        [Authentication] = @Authentication,
        [Settings] = @Settings,
        [SecurityLevel] = @SecurityLevel,
        [LastUpdate] = @LastUpdate,
        [LastUpdateBy] = @LastUpdateBy,
        [Deleted] = @Deleted
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [VideoDevice] WHERE [ID] = @Original_ID
GO

CREATE PROCEDURE [UpdateviewFilter]
    @Priority_ID uniqueidentifier,
    @TimeZone_ID uniqueidentifier,
    @Sound_ID uniqueidentifier,
    @TextColor nvarchar(50),
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8)
AS
    UPDATE [ViewFilter]
    SET [Priority_ID] = @Priority_ID,
        [TimeZone_ID] = @TimeZone_ID,
        [Sound_ID] = @Sound_ID,
        [TextColor] = @TextColor
    WHERE [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion
    IF @@ROWCOUNT > 0
        SELECT [RowVersion] FROM [ViewFilter] WHERE [ID] = @Original_ID
GO

-- Credential numbers within a site start at 0 (the renumbering in
-- JoinCredentialSettingsBySite counts from 0); this gives the lowest number not in use.
CREATE FUNCTION [dbo].[NextAvailableCSBSNumber] (@Site_ID uniqueidentifier)
RETURNS int
AS
BEGIN
    DECLARE @Number int
    IF NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite WHERE Site_ID = @Site_ID AND CredentialNumber = 0)
        RETURN 0
    SELECT @Number = MIN(c.CredentialNumber) + 1
    FROM CredentialSettingsBySite c
    WHERE c.Site_ID = @Site_ID AND c.CredentialNumber IS NOT NULL
      AND NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite n
                      WHERE n.Site_ID = @Site_ID AND n.CredentialNumber = c.CredentialNumber + 1)
    RETURN @Number
END
GO

-- Other insert procedures

CREATE PROCEDURE [InsertPersonCredentialsAndHistory]
    @Person_ID uniqueidentifier,
    @Credential_ID uniqueidentifier,
    @Assigned datetime
AS
    INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@Person_ID, @Credential_ID)
    INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) VALUES (@Person_ID, @Credential_ID, @Assigned)
    SELECT [RowVersion] FROM PersonCredentials WHERE Person_ID = @Person_ID AND Credential_ID = @Credential_ID
GO

CREATE PROCEDURE [InsertImportPersonSettingsBySite]
    @PersonSettingsBySiteImportTable PersonSettingsBySiteImportTable READONLY
AS
    INSERT INTO PersonSettingsBySite (Person_ID, Site_ID)
    SELECT Person_ID, Site_ID FROM @PersonSettingsBySiteImportTable
GO

CREATE PROCEDURE [InsertImportPersonOptionalFields]
    @PersonOptionalFieldsImportTable PersonOptionalFieldsImportTable READONLY
AS
    INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Value)
    SELECT ID, Person_ID, OptionalField_ID, Value FROM @PersonOptionalFieldsImportTable
GO

CREATE PROCEDURE [InsertImportSystemTransaction]
    @SystemTransactionImportTable SystemTransactionImportTable READONLY
AS
    INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
    SELECT ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString
    FROM @SystemTransactionImportTable
GO

CREATE PROCEDURE [InsertImportSystemTransactionItems]
    @SystemTransactionItemsImportTable SystemTransactionItemsImportTable READONLY
AS
    INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition)
    SELECT SystemTransaction_ID, [Type], ObjectID, ListPosition FROM @SystemTransactionItemsImportTable
GO

-- One row per site for a credential, so each site gets its own next free number.
CREATE PROCEDURE [InsertImportCredentialSettingsBySite]
    @CredentialSettingsBySiteImportTable CredentialSettingsBySiteImportTable READONLY
AS
    INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, CredentialNumber)
    SELECT Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, [dbo].[NextAvailableCSBSNumber](Site_ID)
    FROM @CredentialSettingsBySiteImportTable
GO

CREATE PROCEDURE [InsertImportCredentialSiteGroups]
    @CredentialSiteGroupsImportTable CredentialSiteGroupsImportTable READONLY
AS
    INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID)
    SELECT Credential_ID, Site_ID, Group_ID FROM @CredentialSiteGroupsImportTable
GO

-- Queues a full upload (requested action 48) for every live panel of each imported site, as
-- the renumbering in JoinCredentialSettingsBySite does.
CREATE PROCEDURE [InsertImportServerPackage]
    @ServerPackageImportTable ServerPackageImportTable READONLY
AS
    INSERT INTO ServerPackage (ID, Site_ID, Panel_ID, [Status], DateCreated, RequestedAction, MemoryLocation, MemoryBank, MemoryAmount)
    SELECT NEWID(), Panel.Site_ID, Panel.ID, 1, GETUTCDATE(), 48, 0, 0, 0
    FROM Panel
    INNER JOIN @ServerPackageImportTable I ON I.Site_ID = Panel.Site_ID
    INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = Panel.ID
    WHERE Panel.Deleted = 0 AND DeviceStatus.[Status] <> 1 AND Panel.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13)
GO

-- Delete procedures

CREATE PROCEDURE [sp_deletePanel]
    @panelID uniqueidentifier,
    @panelType nvarchar(50),
    @principalID uniqueidentifier
AS
    UPDATE Panel SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @panelID
    UPDATE Door SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE Reader SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE Input SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE AuxiliaryOutput SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE IOCB SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE IntrusionArea SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE IntrusionPartition SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE IntrusionUser SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE IntrusionZone SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Panel_ID = @panelID AND Deleted = 0
    UPDATE ECU SET Deleted = 1 WHERE Panel_ID = @panelID AND Deleted = 0
    DELETE FROM IORule WHERE Panel_ID = @panelID OR OutputPanel_ID = @panelID
    DELETE FROM IOCBRule WHERE Panel_ID = @panelID
    DELETE FROM TimeZoneStatus WHERE Panel_ID = @panelID
    DELETE FROM ServerPackage WHERE Panel_ID = @panelID AND [Status] = 1
GO

CREATE PROCEDURE [sp_deleteACU]
    @panelID uniqueidentifier,
    @principalID uniqueidentifier
AS
    DELETE FROM ACU WHERE Panel_ID = @panelID
    EXEC sp_deletePanel @panelID, NULL, @principalID
GO

CREATE PROCEDURE [sp_deleteECU]
    @panelID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE ECU SET Deleted = 1 WHERE Panel_ID = @panelID
    EXEC sp_deletePanel @panelID, NULL, @principalID
GO

CREATE PROCEDURE [sp_deleteBank]
    @bankID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE Bank SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @bankID
    DELETE FROM BankFloors WHERE Bank_ID = @bankID
    UPDATE ECU SET Deleted = 1 WHERE Bank_ID = @bankID AND Deleted = 0
GO

CREATE PROCEDURE [sp_deleteFloor]
    @floorID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE [Floor] SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @floorID
    DELETE FROM BankFloors WHERE Floor_ID = @floorID
    DELETE FROM ElevatorGroupAccessLevel WHERE Floor_ID = @floorID
GO

CREATE PROCEDURE [sp_deleteCamera]
    @cameraID uniqueidentifier
AS
    DELETE FROM Camera WHERE ID = @cameraID
GO

CREATE PROCEDURE [sp_deleteEPlexDoor]
    @ePlexDoorID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE EPlexDoor SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @ePlexDoorID
    DELETE FROM EPlexGroupAccessLevel WHERE EPlexDoor_ID = @ePlexDoorID
    DELETE FROM EPlexPresent3Groups WHERE Door_ID = @ePlexDoorID
    DELETE FROM DeviceStatus WHERE Device_ID = @ePlexDoorID
GO

-- Routers are Gateway rows whose ParentNumber is the gateway's Number.
CREATE PROCEDURE [sp_deleteGateway]
    @gatewayID uniqueidentifier
AS
    DECLARE @Number int
    SELECT @Number = [Number] FROM Gateway WHERE ID = @gatewayID
    UPDATE EPlexDoor SET Gateway_ID = NULL WHERE Gateway_ID = @gatewayID
    UPDATE EPlexDoor SET Gateway_ID = NULL WHERE Gateway_ID IN (SELECT ID FROM Gateway WHERE IsGateway = 0 AND ParentNumber = @Number)
    DELETE FROM Gateway WHERE IsGateway = 0 AND ParentNumber = @Number
    DELETE FROM Gateway WHERE ID = @gatewayID
GO

-- A door group is marked deleted; its schedules go, and its doors are marked deleted with it.
CREATE PROCEDURE [sp_deleteDoorGroup]
    @doorGroupID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE DoorGroup SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @doorGroupID
    UPDATE EPlexDoor SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE DoorGroup_ID = @doorGroupID AND Deleted = 0
    DELETE FROM DoorGroupSchedules WHERE DoorGroup_ID = @doorGroupID
GO
CREATE PROCEDURE [sp_deleteGroup]
    @groupID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE [Group] SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @groupID
    DELETE FROM CredentialSiteGroups WHERE Group_ID = @groupID
    DELETE FROM DoorGroupAccessLevel WHERE Group_ID = @groupID
    DELETE FROM ElevatorGroupAccessLevel WHERE Group_ID = @groupID
    DELETE FROM EPlexGroupAccessLevel WHERE Group_ID = @groupID
    DELETE FROM AntiPassbackGroups WHERE Group_ID = @groupID
    DELETE FROM Present3Groups WHERE Group_ID = @groupID
    DELETE FROM EPlexPresent3Groups WHERE Group_ID = @groupID
    UPDATE CredentialSettingsBySite SET TemporaryGroup_ID = NULL WHERE TemporaryGroup_ID = @groupID
GO

-- A person is marked deleted with his credentials; his enrolment, credential links, optional
-- field values and visits go. @Original_RowVersion NULL skips the concurrency check.
CREATE PROCEDURE [sp_deletePerson]
    @Original_ID uniqueidentifier,
    @Original_RowVersion binary(8),
    @principalID uniqueidentifier
AS
    UPDATE [Person] SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID
    WHERE ID = @Original_ID AND (@Original_RowVersion IS NULL OR [RowVersion] = @Original_RowVersion)
    IF @@ROWCOUNT > 0
    BEGIN
        UPDATE C SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID
        FROM Credential C JOIN PersonCredentials PC ON PC.Credential_ID = C.ID WHERE PC.Person_ID = @Original_ID
        DELETE CSG FROM CredentialSiteGroups CSG JOIN PersonCredentials PC ON PC.Credential_ID = CSG.Credential_ID WHERE PC.Person_ID = @Original_ID
        DELETE CSBS FROM CredentialSettingsBySite CSBS JOIN PersonCredentials PC ON PC.Credential_ID = CSBS.Credential_ID WHERE PC.Person_ID = @Original_ID
        UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE() WHERE Person_ID = @Original_ID AND Removed IS NULL
        DELETE FROM PersonCredentials WHERE Person_ID = @Original_ID
        DELETE FROM PersonSettingsBySite WHERE Person_ID = @Original_ID
        DELETE FROM PersonOptionalFields WHERE Person_ID = @Original_ID
        DELETE FROM PeopleByVisit WHERE Person_ID = @Original_ID
        DELETE FROM EmailActionPeople WHERE Person_ID = @Original_ID
    END
GO

CREATE PROCEDURE [sp_deleteHoliday]
    @holidayID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE Holiday SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @holidayID
    DELETE FROM SiteHolidays WHERE Holiday_ID = @holidayID
GO

CREATE PROCEDURE [sp_deleteMap]
    @mapID uniqueidentifier
AS
    DELETE FROM Template WHERE ID = @mapID
GO

CREATE PROCEDURE [sp_deleteOptionalField]
    @optFieldID uniqueidentifier
AS
    DELETE FROM PersonOptionalFields WHERE OptionalField_ID = @optFieldID
    DELETE FROM SiteOptionalFields WHERE OptionalField_ID = @optFieldID
    DELETE FROM OptionalField WHERE ID = @optFieldID
GO

CREATE PROCEDURE [sp_deleteSiteOptionalFieldAssignment]
    @optFieldID uniqueidentifier,
    @siteID uniqueidentifier
AS
    DELETE FROM SiteOptionalFields WHERE OptionalField_ID = @optFieldID AND Site_ID = @siteID
    DELETE FROM PersonOptionalFields WHERE OptionalField_ID = @optFieldID AND Site_ID = @siteID
GO

-- A site is marked deleted with its panels and door groups, and its credential enrolment and
-- pending packages go; people's enrolment is left for sp_RemovePersonFromSites.
CREATE PROCEDURE [sp_deleteSite]
    @siteID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE [Site] SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @siteID
    UPDATE Panel SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Site_ID = @siteID AND Deleted = 0
    UPDATE DoorGroup SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE Site_ID = @siteID AND Deleted = 0
    DELETE FROM CredentialSiteGroups WHERE Site_ID = @siteID
    DELETE FROM CredentialSettingsBySite WHERE Site_ID = @siteID
    DELETE FROM ValvivioPrincipalWorkingSites WHERE Site_ID = @siteID
    DELETE FROM ServerPackage WHERE Site_ID = @siteID AND [Status] = 1
GO

-- A time zone is marked deleted with its schedules, and leaves the sites and panels.
CREATE PROCEDURE [sp_deleteTimeZone]
    @timeZoneID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE TimeZone SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @timeZoneID
    UPDATE Schedule SET Deleted = 1 WHERE TimeZone_ID = @timeZoneID
    DELETE FROM SiteTimeZones WHERE TimeZone_ID = @timeZoneID
    DELETE FROM TimeZoneStatus WHERE TimeZone_ID = @timeZoneID
    DELETE FROM Present3TimeZones WHERE TimeZone_ID = @timeZoneID
GO
CREATE PROCEDURE [sp_deleteTimeZoneSettingBySite]
    @siteID uniqueidentifier,
    @timeZoneID uniqueidentifier
AS
    DELETE FROM SiteTimeZones WHERE Site_ID = @siteID AND TimeZone_ID = @timeZoneID
    DELETE FROM TimeZoneStatus WHERE TimeZone_ID = @timeZoneID AND Panel_ID IN (SELECT ID FROM Panel WHERE Site_ID = @siteID)
GO

CREATE PROCEDURE [sp_deleteVideoDevice]
    @videoDeviceID uniqueidentifier,
    @principalID uniqueidentifier
AS
    UPDATE VideoDevice SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID WHERE ID = @videoDeviceID
    DELETE FROM SiteVideoDevices WHERE VideoDevice_ID = @videoDeviceID
    DELETE FROM Camera WHERE VideoDevice_ID = @videoDeviceID
GO

-- The link is removed; the escalation itself goes once no transaction setting uses it.
CREATE PROCEDURE [sp_deleteEscalation]
    @transactionSettingsID uniqueidentifier,
    @escalationID uniqueidentifier
AS
    DELETE FROM TransactionSettingsEscalations WHERE TransactionSettings_ID = @transactionSettingsID AND Escalation_ID = @escalationID
    IF NOT EXISTS (SELECT 1 FROM TransactionSettingsEscalations WHERE Escalation_ID = @escalationID)
    BEGIN
        DELETE FROM EscalationOutputs WHERE Escalation_ID = @escalationID
        DELETE FROM EscalationStatus WHERE Escalation_ID = @escalationID
        DELETE FROM Escalation WHERE ID = @escalationID
    END
GO

CREATE PROCEDURE [sp_deleteViewFilter]
    @transactionSettingsID uniqueidentifier,
    @viewFilterID uniqueidentifier
AS
    DELETE FROM TransactionSettingsViewFilters WHERE TransactionSettings_ID = @transactionSettingsID AND ViewFilter_ID = @viewFilterID
    IF NOT EXISTS (SELECT 1 FROM TransactionSettingsViewFilters WHERE ViewFilter_ID = @viewFilterID)
    BEGIN
        DELETE FROM ViewFilterPrincipals WHERE ViewFilter_ID = @viewFilterID
        DELETE FROM ViewFilter WHERE ID = @viewFilterID
    END
GO

-- Directory agent procedures

-- Enrols the person in the live sites whose CustomID is one of the directory group names and
-- returns the sites newly enrolled (ID, Name).
CREATE PROCEDURE [sp_AddPersonToSites]
    @Person_ID uniqueidentifier,
    @Sites CustomIDsTable READONLY
AS
    CREATE TABLE #NewSites (ID uniqueidentifier NOT NULL, Name nvarchar(100) NULL)
    INSERT INTO #NewSites (ID, Name)
    SELECT DISTINCT S.ID, S.Name
    FROM [Site] S
    INNER JOIN @Sites T ON T.CustomID = S.CustomID
    WHERE S.Deleted = 0
      AND NOT EXISTS (SELECT 1 FROM PersonSettingsBySite P WHERE P.Person_ID = @Person_ID AND P.Site_ID = S.ID)
    INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) SELECT @Person_ID, ID FROM #NewSites
    SELECT ID, Name FROM #NewSites
    DROP TABLE #NewSites
GO

-- Removes the person's enrolment in sites that have been deleted and returns those sites
-- (ID, Name).
CREATE PROCEDURE [sp_RemovePersonFromSites]
    @Person_ID uniqueidentifier
AS
    CREATE TABLE #OldSites (ID uniqueidentifier NOT NULL, Name nvarchar(100) NULL)
    INSERT INTO #OldSites (ID, Name)
    SELECT S.ID, S.Name
    FROM PersonSettingsBySite P
    INNER JOIN [Site] S ON S.ID = P.Site_ID
    WHERE P.Person_ID = @Person_ID AND S.Deleted = 1
    DELETE FROM PersonSettingsBySite WHERE Person_ID = @Person_ID AND Site_ID IN (SELECT ID FROM #OldSites)
    SELECT ID, Name FROM #OldSites
    DROP TABLE #OldSites
GO

-- Runs before the directory agent adds a person's new credential. @ChangeOption follows
-- ADCredentialChangedOption: 1 deactivates, 2 deletes the person's current credentials. Each
-- change is written to the system log.
CREATE PROCEDURE [sp_ADCredentialChange]
    @Person_ID uniqueidentifier,
    @Principal_ID uniqueidentifier,
    @ChangeOption int,
    @Workstation nvarchar(255)
AS
    CREATE TABLE #Creds (ID uniqueidentifier NOT NULL, Number nvarchar(50) NULL)
    INSERT INTO #Creds (ID, Number)
    SELECT C.ID, C.Number
    FROM Credential C
    INNER JOIN PersonCredentials PC ON PC.Credential_ID = C.ID
    WHERE PC.Person_ID = @Person_ID AND C.Deleted = 0 AND (@ChangeOption = 2 OR C.IsActive = 1)

    IF @ChangeOption = 1
    BEGIN
        UPDATE Credential SET IsActive = 0, LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID
        WHERE ID IN (SELECT ID FROM #Creds)
        INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
        SELECT NEWID(), NULL, GETUTCDATE(), 3, @Principal_ID, @Workstation, N'Is Active: False', N'Credential', Number FROM #Creds
    END

    IF @ChangeOption = 2
    BEGIN
        UPDATE Credential SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID
        WHERE ID IN (SELECT ID FROM #Creds)
        DELETE FROM CredentialSiteGroups WHERE Credential_ID IN (SELECT ID FROM #Creds)
        DELETE FROM CredentialSettingsBySite WHERE Credential_ID IN (SELECT ID FROM #Creds)
        DELETE FROM PersonCredentials WHERE Person_ID = @Person_ID AND Credential_ID IN (SELECT ID FROM #Creds)
        UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE()
        WHERE Person_ID = @Person_ID AND Removed IS NULL AND Credential_ID IN (SELECT ID FROM #Creds)
        INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
        SELECT NEWID(), NULL, GETUTCDATE(), 1, @Principal_ID, @Workstation, N'', N'Credential', Number FROM #Creds
    END
    DROP TABLE #Creds
GO

-- Enrols the new credential in every live directory site the person is enrolled in, while the
-- site holds fewer credentials than its limit (@7900MaxNumOfCreds for extended-memory sites,
-- @MaxNumOfCreds otherwise), then gives it up to @MaxGroups of the site's groups named in
-- @GroupNames, lowest numbers first, and marks the E-Plex doors of those groups dirty.
CREATE PROCEDURE [sp_AD_AddCredentialToSites]
    @Person_ID uniqueidentifier,
    @Credential_ID uniqueidentifier,
    @MaxNumOfCreds int,
    @7900MaxNumOfCreds int,
    @MaxGroups int,
    @GroupNames NamesTable READONLY
AS
    CREATE TABLE #Sites (ID uniqueidentifier NOT NULL)
    INSERT INTO #Sites (ID)
    SELECT S.ID
    FROM PersonSettingsBySite P
    INNER JOIN [Site] S ON S.ID = P.Site_ID
    WHERE P.Person_ID = @Person_ID AND S.Deleted = 0 AND S.ADAgent = 1
      AND NOT EXISTS (SELECT 1 FROM CredentialSettingsBySite X WHERE X.Credential_ID = @Credential_ID AND X.Site_ID = S.ID)
      AND (SELECT COUNT(*) FROM CredentialSettingsBySite C WHERE C.Site_ID = S.ID)
          < CASE WHEN S.ExtendedMemory = 1 THEN @7900MaxNumOfCreds ELSE @MaxNumOfCreds END

    INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, CredentialNumber)
    SELECT @Credential_ID, ID, 0, [dbo].[NextAvailableCSBSNumber](ID) FROM #Sites

    INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID)
    SELECT @Credential_ID, R.Site_ID, R.Group_ID
    FROM (SELECT SG.Site_ID, G.ID AS Group_ID,
                 ROW_NUMBER() OVER (PARTITION BY SG.Site_ID ORDER BY G.[Number]) AS RowNumber
          FROM [Group] G
          INNER JOIN SiteGroups SG ON SG.Group_ID = G.ID
          INNER JOIN #Sites S ON S.ID = SG.Site_ID
          INNER JOIN @GroupNames N ON N.Name = G.Name
          WHERE G.Deleted = 0) R
    WHERE R.RowNumber <= @MaxGroups

    IF (SELECT PT.EPlexPersonType FROM PersonType PT INNER JOIN Person P ON P.PersonType_ID = PT.ID WHERE P.ID = @Person_ID) > -1
        UPDATE DS SET Dirty = 1
        FROM CredentialSiteGroups CSG
        INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = CSG.Group_ID AND EGAL.TimeZone_ID <> '846E966E-0000-0000-0000-0000846E966E'
        INNER JOIN [Group] G ON G.ID = EGAL.Group_ID
        INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID
        WHERE G.IsEPlex = 1 AND CSG.Credential_ID = @Credential_ID
    DROP TABLE #Sites
GO

-- Other procedures

-- Creates groups 1 to @maxGroups in the site, skipping numbers the site already has.
CREATE PROCEDURE [sp_InsertGroups]
    @siteID uniqueidentifier,
    @updateBy uniqueidentifier,
    @maxGroups int,
    @groupText nvarchar(47),
    @updated datetime
AS
    DECLARE @Number int
    DECLARE @Group_ID uniqueidentifier
    SET @Number = 1
    WHILE @Number <= @maxGroups
    BEGIN
        IF NOT EXISTS (SELECT 1 FROM [Group] G INNER JOIN SiteGroups SG ON SG.Group_ID = G.ID
                       WHERE SG.Site_ID = @siteID AND G.[Number] = @Number AND G.Deleted = 0)
        BEGIN
            SET @Group_ID = NEWID()
            INSERT INTO [Group] (ID, [Number], IsVisitor, Name, Active, IsEPlex, SecurityLevel, LastUpdate, LastUpdateBy, Deleted)
            VALUES (@Group_ID, @Number, 0, LEFT(@groupText + N' ' + CAST(@Number AS nvarchar(10)), 50), 1, 0, 0, @updated, @updateBy, 0)
            INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@siteID, @Group_ID)
        END
        SET @Number = @Number + 1
    END
GO

-- Returns the comma-separated names of what still uses the time zone; the caller turns each
-- name into its resource text.
CREATE PROCEDURE [sp_getTimeZoneReferences]
    @tzID uniqueidentifier,
    @retVal nvarchar(2000) OUTPUT
AS
    SET @retVal = N''
    IF EXISTS (SELECT 1 FROM Door WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'Door,'
    IF EXISTS (SELECT 1 FROM Door WHERE DualCustodyTimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'DualCustody,'
    IF EXISTS (SELECT 1 FROM Reader WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'Reader,'
    IF EXISTS (SELECT 1 FROM Input WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'Input,'
    IF EXISTS (SELECT 1 FROM AuxiliaryOutput WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'AuxiliaryOutput,'
    IF EXISTS (SELECT 1 FROM IOCB WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'IOCB,'
    IF EXISTS (SELECT 1 FROM [Floor] WHERE TimeZone_ID = @tzID AND Deleted = 0) SET @retVal = @retVal + N'Floor,'
    IF EXISTS (SELECT 1 FROM DoorGroupAccessLevel WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'DoorGroupAccessLevel,'
    IF EXISTS (SELECT 1 FROM ElevatorGroupAccessLevel WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'ElevatorGroupAccessLevel,'
    IF EXISTS (SELECT 1 FROM EPlexGroupAccessLevel WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'EPlexGroupAccessLevel,'
    IF EXISTS (SELECT 1 FROM DoorGroupSchedules WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'EPlexDoorGroupSchedule,'
    IF EXISTS (SELECT 1 FROM Present3TimeZones WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'Present3TimeZones,'
    IF EXISTS (SELECT 1 FROM CommandAction WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'CommandAction,'
    IF EXISTS (SELECT 1 FROM EmailAction WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'EmailAction,'
    IF EXISTS (SELECT 1 FROM MapAction WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'MapAction,'
    IF EXISTS (SELECT 1 FROM VideoAction WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'VideoAction,'
    IF EXISTS (SELECT 1 FROM Escalation WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'Escalation,'
    IF EXISTS (SELECT 1 FROM LoggingFilter WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'LoggingFilter,'
    IF EXISTS (SELECT 1 FROM ViewFilter WHERE TimeZone_ID = @tzID) SET @retVal = @retVal + N'ViewFilter,'
GO

-- @AutoDeleteType follows AutoDeleteOnExpiryType: 1 removes the expired credential from the
-- site, 2 deletes the credential, 3 deletes its person as well. Each change is written to the
-- system log under @Principal_ID and @Workstation.
CREATE PROCEDURE [sp_dailyDeleteOnExpiry]
    @Principal_ID uniqueidentifier,
    @AutoDeleteType int,
    @Workstation nvarchar(50)
AS
    CREATE TABLE #Expired (Credential_ID uniqueidentifier NOT NULL, Site_ID uniqueidentifier NOT NULL, Number nvarchar(50) NULL)
    INSERT INTO #Expired (Credential_ID, Site_ID, Number)
    SELECT CSBS.Credential_ID, CSBS.Site_ID, C.Number
    FROM CredentialSettingsBySite CSBS
    INNER JOIN Credential C ON C.ID = CSBS.Credential_ID
    WHERE CSBS.ValidTo IS NOT NULL AND CSBS.ValidTo < GETUTCDATE() AND C.Deleted = 0

    IF @AutoDeleteType = 1
    BEGIN
        DELETE CSG FROM CredentialSiteGroups CSG
        INNER JOIN #Expired E ON E.Credential_ID = CSG.Credential_ID AND E.Site_ID = CSG.Site_ID
        DELETE CSBS FROM CredentialSettingsBySite CSBS
        INNER JOIN #Expired E ON E.Credential_ID = CSBS.Credential_ID AND E.Site_ID = CSBS.Site_ID
        INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
        SELECT NEWID(), Site_ID, GETUTCDATE(), 6, @Principal_ID, @Workstation, N'Expired', N'Credential', Number FROM #Expired
    END

    IF @AutoDeleteType = 2 OR @AutoDeleteType = 3
    BEGIN
        CREATE TABLE #Creds (ID uniqueidentifier NOT NULL, Number nvarchar(50) NULL)
        INSERT INTO #Creds (ID, Number) SELECT DISTINCT Credential_ID, Number FROM #Expired
        IF @AutoDeleteType = 3
        BEGIN
            CREATE TABLE #People (ID uniqueidentifier NOT NULL, Name nvarchar(101) NULL)
            INSERT INTO #People (ID, Name)
            SELECT DISTINCT P.ID, P.GivenName + N' ' + P.Surname
            FROM Person P INNER JOIN PersonCredentials PC ON PC.Person_ID = P.ID
            WHERE PC.Credential_ID IN (SELECT ID FROM #Creds) AND P.Deleted = 0
            INSERT INTO #Creds (ID, Number)
            SELECT C.ID, C.Number FROM Credential C INNER JOIN PersonCredentials PC ON PC.Credential_ID = C.ID
            WHERE PC.Person_ID IN (SELECT ID FROM #People) AND C.Deleted = 0 AND C.ID NOT IN (SELECT ID FROM #Creds)
            UPDATE Person SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID WHERE ID IN (SELECT ID FROM #People)
            DELETE FROM PersonSettingsBySite WHERE Person_ID IN (SELECT ID FROM #People)
            INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
            SELECT NEWID(), NULL, GETUTCDATE(), 1, @Principal_ID, @Workstation, N'Expired', N'Person', Name FROM #People
            DROP TABLE #People
        END
        UPDATE Credential SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @Principal_ID WHERE ID IN (SELECT ID FROM #Creds)
        DELETE FROM CredentialSiteGroups WHERE Credential_ID IN (SELECT ID FROM #Creds)
        DELETE FROM CredentialSettingsBySite WHERE Credential_ID IN (SELECT ID FROM #Creds)
        UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE() WHERE Removed IS NULL AND Credential_ID IN (SELECT ID FROM #Creds)
        DELETE FROM PersonCredentials WHERE Credential_ID IN (SELECT ID FROM #Creds)
        INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)
        SELECT NEWID(), NULL, GETUTCDATE(), 1, @Principal_ID, @Workstation, N'Expired', N'Credential', Number FROM #Creds
        DROP TABLE #Creds
    END
    DROP TABLE #Expired
GO

-- Moves annual holidays (RecurrenceMode 1) whose date has passed into the current or next year.
CREATE PROCEDURE [sp_UpdatePastAnnualHolidays]
AS
    UPDATE Holiday SET HolidayDate = DATEADD(YEAR, DATEDIFF(YEAR, HolidayDate, GETUTCDATE()), HolidayDate)
    WHERE RecurrenceMode = 1 AND Deleted = 0 AND HolidayDate IS NOT NULL
      AND HolidayDate < DATEADD(DAY, DATEDIFF(DAY, 0, GETUTCDATE()), 0)
    UPDATE Holiday SET HolidayDate = DATEADD(YEAR, 1, HolidayDate)
    WHERE RecurrenceMode = 1 AND Deleted = 0 AND HolidayDate IS NOT NULL
      AND HolidayDate < DATEADD(DAY, DATEDIFF(DAY, 0, GETUTCDATE()), 0)
GO

CREATE PROCEDURE [sp_UpdateGatewayMAC]
    @ID uniqueidentifier,
    @MACAddress nvarchar(255)
AS
    UPDATE Gateway SET MACAddress = @MACAddress WHERE ID = @ID
GO

-- Ends the connection records not refreshed for 20 minutes, so a starting agent does not count
-- an agent that has stopped as still running.
CREATE PROCEDURE [sp_KillSessions]
AS
    DELETE FROM SoftwareConnections WHERE LastSeen <= DATEADD(MINUTE, -20, GETUTCDATE())
GO

-- The agent's pulse: one row whose LastPulse is the time of the last WatchDog call.
CREATE PROCEDURE [sp_WatchDog]
AS
    IF EXISTS (SELECT 1 FROM ScheduledTaskRunning WHERE ID = 1)
        UPDATE ScheduledTaskRunning SET LastPulse = GETUTCDATE() WHERE ID = 1
    ELSE
        INSERT INTO ScheduledTaskRunning (ID, LastPulse) VALUES (1, GETUTCDATE())
GO

-- Rows the program expects to find

-- The application settings are read with SELECT TOP 1; this is the one settings row, with
-- every feature off.
INSERT INTO ApplicationSettings (ID, AutoClearDays, AutoClearAll, EnforcePeopleSiteEnrollment, AutoDeleteOnExpiry)
VALUES (NEWID(), 0, 0, 0, 0)
GO

-- The contact rows are only ever updated (UpdateApplicationContact; there is no insert), so the
-- dealer (ContactType 0) and customer (ContactType 1) rows ship empty.
INSERT INTO ApplicationContact (ID, ContactType, IsRegistered) VALUES (NEWID(), 0, 0)
INSERT INTO ApplicationContact (ID, ContactType, IsRegistered) VALUES (NEWID(), 1, 0)
GO

-- The built-in time zones under the IDs DAL.TimeZone gives them: No Access, 24 hours, and
-- Always for E-Plex locks (Type 1).
INSERT INTO TimeZone (ID, Name, Type, GlobalMessage, Deleted) VALUES ('846E966E-0000-0000-0000-0000846E966E', N'No Access', 0, 0, 0)
INSERT INTO TimeZone (ID, Name, Type, GlobalMessage, Deleted) VALUES ('846E966E-2400-2400-2400-2400846E966E', N'24HR', 0, 0, 0)
INSERT INTO TimeZone (ID, Name, Type, GlobalMessage, Deleted) VALUES ('846E966E-2401-2401-2401-2401846E966E', N'Always', 1, 0, 0)
GO

-- The built-in person types under the IDs DAL.PersonType gives them: Employee (the default for
-- new people) and Visitor (the default for visitor users).
INSERT INTO PersonType (ID, Name, IsVisitor, EPlexPersonType) VALUES ('846E966E-E3E3-0000-0000-0000846E966E', N'Employee', 0, -1)
INSERT INTO PersonType (ID, Name, IsVisitor, EPlexPersonType) VALUES ('846E966E-715E-0000-0000-0000846E966E', N'Visitor', 1, -1)
GO

-- The default device images (DefaultDeviceImagesSetup; the status pages look theirs up by
-- type) and the device status images (DeviceStatusImagesSetup), one row per device type
-- (Enums.DeviceType) and status image (Enums.DeviceStatusImages) the screens show. A row holds
-- no picture until one is attached; until then the client shows its built-in one.
INSERT INTO DefaultDeviceImage (ID, Type) VALUES
    (NEWID(), 1), (NEWID(), 2), (NEWID(), 3), (NEWID(), 4), (NEWID(), 6), (NEWID(), 7), (NEWID(), 9),
    (NEWID(), 11), (NEWID(), 12), (NEWID(), 13), (NEWID(), 14), (NEWID(), 16), (NEWID(), 17), (NEWID(), 18)
GO

INSERT INTO DeviceStatusImage (ID, Status) VALUES
    (NEWID(), 0), (NEWID(), 1), (NEWID(), 2), (NEWID(), 3), (NEWID(), 4), (NEWID(), 5), (NEWID(), 6),
    (NEWID(), 7), (NEWID(), 8), (NEWID(), 9), (NEWID(), 10), (NEWID(), 11), (NEWID(), 12), (NEWID(), 13),
    (NEWID(), 14), (NEWID(), 15), (NEWID(), 16), (NEWID(), 17), (NEWID(), 18), (NEWID(), 19), (NEWID(), 20),
    (NEWID(), 21), (NEWID(), 22)
GO

-- The schema's version, for CheckDatabaseVersion and DatabaseMaintenance.DatabaseVersion.
INSERT INTO DatabaseVersion (Version) VALUES (N'1.0.0.0')
GO

-- The manual backup's run record under DAL.DatabaseMaintenance.ManualBackupID: the client sets
-- RunStatus 1 to ask the agent for a backup, which reports 2 (done) or 3 (failed).
INSERT INTO ScheduledTaskLastRun (ScheduledTask_ID, LastRun, RunStatus) VALUES ('B4C0F1E2-0A11-4D5E-9B1A-000000000001', NULL, 0)
GO
