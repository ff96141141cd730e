' Lists every kind of package as a fixed integer code, each member tied by its
' LocalizedDescription attribute to a key in EnumResource that supplies its displayed text.
' Members are grouped under the Location region, codes 0 to 128, and the Intrusion region, codes
' 200 to 414; the regions only fold the editor view and change no value. The numbering has gaps,
' so an integer in a gap can still be cast to PackageType but has no name. Some members share a
' number and are then the same value; others share only a text key and stay distinct codes.
Imports GenericToolBox.ExtensionMethods
Namespace Enums
Public Enum PackageType
#Region "Location"
    ''' <summary>
    ''' Every member carries an explicit number, so moving lines changes nothing while editing a
    ''' number changes the code itself; because DoorLock is 0, a PackageType variable that was never
    ''' assigned reads as DoorLock.
    ''' </summary>
    <LocalizedDescription("DoorLock", GetType(My.Resources.EnumResource))> DoorLock = 0
    <LocalizedDescription("DoorUnlock", GetType(My.Resources.EnumResource))> DoorUnlock = 1
    <LocalizedDescription("DoorPulse", GetType(My.Resources.EnumResource))> DoorPulse = 2
    <LocalizedDescription("DoorLockAll", GetType(My.Resources.EnumResource))> DoorLockAll = 3
    <LocalizedDescription("DoorUnlockAll", GetType(My.Resources.EnumResource))> DoorUnlockAll = 4
    ''' <summary>
    ''' DoorsUnlockAll and DoorsNormalAll name the same codes as DoorUnlockAll (4) and DoorLockAll
    ''' (3): the all-doors package that unlocks every door or returns every door to normal.
    ''' </summary>
    <LocalizedDescription("DoorUnlockAll", GetType(My.Resources.EnumResource))> DoorsUnlockAll = 4
    ''' <summary>
    ''' With DoorsNormalAll equal to DoorLockAll, any comparison or Select Case branch for 3 matches
    ''' both names, and turning the value 3 back into a name cannot show which one the caller meant.
    ''' </summary>
    <LocalizedDescription("DoorLockAll", GetType(My.Resources.EnumResource))> DoorsNormalAll = 3
    ''' <summary>
    ''' DoorStatus (5) is followed by PanelClockSync (9), so 6, 7 and 8 name no member here; 6 and 7
    ''' are auxiliary output codes in OutputTransactions, a separate type, so a raw 6 means
    ''' different things depending on which enum it is read as.
    ''' </summary>
    <LocalizedDescription("DoorStatus", GetType(My.Resources.EnumResource))> DoorStatus = 5
    ''' <summary>
    ''' PanelClockSync (9), ClockSync (209) and DMPClockSync (403) all point at the ClockSync text
    ''' key, so they look identical when displayed; code that dispatches on them must compare the
    ''' numbers, not the shown text.
    ''' </summary>
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> PanelClockSync = 9
    <LocalizedDescription("PanelName", GetType(My.Resources.EnumResource))> PanelName = 10
    ''' <summary>
    ''' InputNames (13) comes before DoorName (12), and AuxOutputName (18) comes before
    ''' DoorTimerUnlock (19); only the assigned numbers matter, and 11, 14, 16 and 17 are unused.
    ''' </summary>
    <LocalizedDescription("InputNames", GetType(My.Resources.EnumResource))> InputNames = 13
    <LocalizedDescription("DoorName", GetType(My.Resources.EnumResource))> DoorName = 12
    <LocalizedDescription("ReaderName", GetType(My.Resources.EnumResource))> ReaderName = 15
    <LocalizedDescription("DoorTimerUnlock", GetType(My.Resources.EnumResource))> DoorTimerUnlock = 19
    <LocalizedDescription("AuxOutputName", GetType(My.Resources.EnumResource))> AuxOutputName = 18
    <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))> DoorHeldOpen = 20
    <LocalizedDescription("DoorMode", GetType(My.Resources.EnumResource))> DoorMode = 21
    <LocalizedDescription("Holiday", GetType(My.Resources.EnumResource))> Holiday = 22
    <LocalizedDescription("InputsAssignedOutputs", GetType(My.Resources.EnumResource))> InputsAssignedOutputs = 23
    <LocalizedDescription("DoorAlarms", GetType(My.Resources.EnumResource))> DoorAlarms = 25
    <LocalizedDescription("RNIPChange", GetType(My.Resources.EnumResource))> RNIPChange = 28
    <LocalizedDescription("ChangeReaderMode", GetType(My.Resources.EnumResource))> ChangeReaderMode = 33
    <LocalizedDescription("Password", GetType(My.Resources.EnumResource))> Password = 34
    <LocalizedDescription("InputStatus", GetType(My.Resources.EnumResource))> InputStatus = 36
    <LocalizedDescription("TimeZoneStatus", GetType(My.Resources.EnumResource))> TimeZoneStatus = 38
    <LocalizedDescription("GroupAccessLevels", GetType(My.Resources.EnumResource))> GroupAccessLevels = 39
    ''' <summary>
    ''' TimeZone (40), ETimeZone (46), TimeZoneAll (56) and ETimeZoneAll (57) all use the TimeZone
    ''' text key, so the user sees one label for four codes that a handler must still tell apart by
    ''' number.
    ''' </summary>
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZone = 40
    <LocalizedDescription("AssignTZToInput", GetType(My.Resources.EnumResource))> AssignTZToInput = 41
    <LocalizedDescription("AssignTZToAuxOutput", GetType(My.Resources.EnumResource))> AssignTZToAuxOutput = 42
    <LocalizedDescription("AssignTZToDoor", GetType(My.Resources.EnumResource))> AssignTZToDoor = 43
    ''' <summary>
    ''' The assign-time-zone codes are 41, 42, 43, 45 and 47; 44 is unused and 46 belongs to
    ''' ETimeZone, so the family is not a contiguous range that can be tested with simple bounds.
    ''' </summary>
    <LocalizedDescription("AssignTZToReader", GetType(My.Resources.EnumResource))> AssignTZToReader = 45
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> ETimeZone = 46
    <LocalizedDescription("AssignTZToFloor", GetType(My.Resources.EnumResource))> AssignTZToFloor = 47
    <LocalizedDescription("AllCredentials", GetType(My.Resources.EnumResource))> AllCredentials = 48
    ''' <summary>
    ''' The compiler accepts a repeated number without warning, as with 3, 4 and 55 here, so a new
    ''' member given an existing value silently becomes another name for that code rather than a new
    ''' kind of package.
    ''' </summary>
    <LocalizedDescription("RestAntiPassback", GetType(My.Resources.EnumResource))> RestAntiPassback = 55
    ''' <summary>
    ''' AcuResetAntiPassback is the same site-wide reset code as RestAntiPassback; the reset of one
    ''' credential (its ID in MemoryLocation) takes 54.
    ''' </summary>
    <LocalizedDescription("RestAntiPassback", GetType(My.Resources.EnumResource))> AcuResetAntiPassback = 55
    <LocalizedDescription("AcuCredentialAntipass", GetType(My.Resources.EnumResource))> AcuCredentialAntipass = 54
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZoneAll = 56
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> ETimeZoneAll = 57
    <LocalizedDescription("HandicapDoorTimeUnlock", GetType(My.Resources.EnumResource))> HandicapDoorTimeUnlock = 58
    <LocalizedDescription("HandicapDoorHeldOpenTimer", GetType(My.Resources.EnumResource))> HandicapDoorHeldOpenTimer = 59
    <LocalizedDescription("ReaderModeStatus", GetType(My.Resources.EnumResource))> ReaderModeStatus = 61
    <LocalizedDescription("DisasterRecovery", GetType(My.Resources.EnumResource))> DisasterRecovery = 62
    <LocalizedDescription("ReaderDiag", GetType(My.Resources.EnumResource))> ReaderDiag = 64
    <LocalizedDescription("IOCBOutputStatus", GetType(My.Resources.EnumResource))> IOCBOutputStatus = 68
    <LocalizedDescription("IOCBInputStatus", GetType(My.Resources.EnumResource))> IOCBInputStatus = 69
    <LocalizedDescription("LockdownStatus", GetType(My.Resources.EnumResource))> LockdownStatus = 71
    <LocalizedDescription("IOCBPulse", GetType(My.Resources.EnumResource))> IOCBPulse = 73
    <LocalizedDescription("SecureFloor", GetType(My.Resources.EnumResource))> SecureFloor = 84
    <LocalizedDescription("UnsecureFloor", GetType(My.Resources.EnumResource))> UnsecureFloor = 85
    <LocalizedDescription("CardCount", GetType(My.Resources.EnumResource))> CardCount = 86
    <LocalizedDescription("WatchDog", GetType(My.Resources.EnumResource))> WatchDog = 87
    <LocalizedDescription("RetrieveJumpers", GetType(My.Resources.EnumResource))> RetrieveJumpers = 88
    <LocalizedDescription("MemoryViewer", GetType(My.Resources.EnumResource))> MemoryViewer = 89
    <LocalizedDescription("LockdownOn", GetType(My.Resources.EnumResource))> LockdownOn = 90
    <LocalizedDescription("LockdownOff", GetType(My.Resources.EnumResource))> LockdownOff = 91
    ''' <summary>
    ''' SetAntiPassbackResetTime (92) is the highest code below 100, leaving 93 to 99 without a
    ''' member.
    ''' </summary>
    <LocalizedDescription("SetAntiPassbackResetTime", GetType(My.Resources.EnumResource))> SetAntiPassbackResetTime = 92
    ' 100+ numbers are transactions sent by the ACU

    <LocalizedDescription("FirmwareVerson", GetType(My.Resources.EnumResource))> FirmwareVerson = 100
    ''' <summary>
    ''' From FirmwareVerson (100) up to RTEInformation (128) the codes are contiguous, so a new
    ''' member placed in this block must use 129 or above to avoid aliasing an existing code.
    ''' </summary>
    <LocalizedDescription("FloorTimedUnlock", GetType(My.Resources.EnumResource))> FloorTimedUnlock = 101
    <LocalizedDescription("FloorStatus", GetType(My.Resources.EnumResource))> FloorStatus = 102
    <LocalizedDescription("AuxOutputStatus", GetType(My.Resources.EnumResource))> AuxOutputStatus = 103
    <LocalizedDescription("TZToggle", GetType(My.Resources.EnumResource))> TZToggle = 104
    <LocalizedDescription("InputToggle", GetType(My.Resources.EnumResource))> InputToggle = 105
    <LocalizedDescription("AuxOutputToggle", GetType(My.Resources.EnumResource))> AuxOutputToggle = 106
    <LocalizedDescription("IOCBInputToggle", GetType(My.Resources.EnumResource))> IOCBInputToggle = 107
    <LocalizedDescription("IOCBOutputToggle", GetType(My.Resources.EnumResource))> IOCBOutputToggle = 108
    <LocalizedDescription("FloorHoldTimer", GetType(My.Resources.EnumResource))> FloorHoldTimer = 109
    <LocalizedDescription("IORule", GetType(My.Resources.EnumResource))> IORule = 110
    <LocalizedDescription("IOCBTimer", GetType(My.Resources.EnumResource))> IOCBTimer = 111
    <LocalizedDescription("IOCBRule", GetType(My.Resources.EnumResource))> IOCBRule = 112
    <LocalizedDescription("AssignTZToIOCBInput", GetType(My.Resources.EnumResource))> AssignTZToIOCBInput = 113
    <LocalizedDescription("AssignTZToIOCBOutput", GetType(My.Resources.EnumResource))> AssignTZToIOCBOutput = 114
    <LocalizedDescription("Present3", GetType(My.Resources.EnumResource))> Present3 = 115
    <LocalizedDescription("ReaderInfo", GetType(My.Resources.EnumResource))> ReaderInfo = 116

    ''iAM RTE
    <LocalizedDescription("RTE", GetType(My.Resources.EnumResource))> RTE = 117
    <LocalizedDescription("DualCustody", GetType(My.Resources.EnumResource))> DualCustody = 118
    <LocalizedDescription("PowerFailOutput", GetType(My.Resources.EnumResource))> PowerFailOutput = 119
    <LocalizedDescription("DuressOutput", GetType(My.Resources.EnumResource))> DuressOutput = 120
    <LocalizedDescription("InvalidCodeOutput", GetType(My.Resources.EnumResource))> InvalidCodeOutput = 121
    <LocalizedDescription("PowerFailTime", GetType(My.Resources.EnumResource))> PowerFailTime = 122

    ''Credential
    <LocalizedDescription("NewCredential", GetType(My.Resources.EnumResource))> NewCredential = 123
    <LocalizedDescription("CredentialDelete", GetType(My.Resources.EnumResource))> CredentialDelete = 124
    <LocalizedDescription("CredentialUpdate", GetType(My.Resources.EnumResource))> CredentialUpdate = 125
    <LocalizedDescription("AntiPassback", GetType(My.Resources.EnumResource))> AntiPassback = 126

    '' Hardware Settings
    <LocalizedDescription("HardwareSettings", GetType(My.Resources.EnumResource))> HardwareSettings = 127

    '' RTE Information
    <LocalizedDescription("RTEInformation", GetType(My.Resources.EnumResource))> RTEInformation = 128
#End Region

#Region "Intrusion"
    '' Begin Intrusion Enums
    <LocalizedDescription("ArmPartition", GetType(My.Resources.EnumResource))> ArmPartition = 200
    ''' <summary>
    ''' ArmPartitionWithPIN (203) reuses the ArmPartition text key, so the two arm requests display
    ''' alike though their codes differ; 201 and 202 name no member.
    ''' </summary>
    <LocalizedDescription("ArmPartition", GetType(My.Resources.EnumResource))> ArmPartitionWithPIN = 203
    <LocalizedDescription("DisarmPartition", GetType(My.Resources.EnumResource))> DisarmPartition = 204
    <LocalizedDescription("IntrusionTest", GetType(My.Resources.EnumResource))> IntrusionTest = 205
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> ClockSync = 209
    ''' <summary>
    ''' The user codes 225 to 227 and the zone codes 228 and 229 follow directly, leaving 206 to 208
    ''' and 210 to 224 unused in this block.
    ''' </summary>
    <LocalizedDescription("UpdateUser", GetType(My.Resources.EnumResource))> UpdateUser = 225
    <LocalizedDescription("DeleteUser", GetType(My.Resources.EnumResource))> DeleteUser = 226
    <LocalizedDescription("UpdateAllUsers", GetType(My.Resources.EnumResource))> UpdateAllUsers = 227

    '' Commands for DSCPC & dmp  1616
    <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))> ZoneBypass = 228
    <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))> ZoneUnbypass = 229

    '' Commands For Koyn
    <LocalizedDescription("KONESpecificConnectedMask", GetType(My.Resources.EnumResource))> KONESpecificConnectedMask = 300
    ''' <summary>
    ''' The mask codes 300 to 303 form their own contiguous block between the partition commands
    ''' below 300 and the area commands from 401.
    ''' </summary>
    <LocalizedDescription("KONESpecificDisconnectedMask", GetType(My.Resources.EnumResource))> KONESpecificDisconnectedMask = 301
    <LocalizedDescription("KONEGlobalConnectedMask", GetType(My.Resources.EnumResource))> KONEGlobalConnectedMask = 302
    <LocalizedDescription("KONEGlobalDisconnectedMask", GetType(My.Resources.EnumResource))> KONEGlobalDisconnectedMask = 303


    ''' <summary>
    ''' ArmArea to SensorReset use 401 to 412, with 406, 407 and 410 unused; DMPClockSync,
    ''' DMPZoneBypass and DMPZoneUnbypass repeat the text keys of 209, 228 and 229 under new
    ''' numbers, so the shown label does not reveal which block a package belongs to.
    ''' </summary>
    <LocalizedDescription("ArmArea", GetType(My.Resources.EnumResource))> ArmArea = 401
    <LocalizedDescription("DisarmArea", GetType(My.Resources.EnumResource))> DisarmArea = 402
    <LocalizedDescription("ClockSync", GetType(My.Resources.EnumResource))> DMPClockSync = 403
    <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))> DMPZoneBypass = 404
    <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))> DMPZoneUnbypass = 405
    <LocalizedDescription("ZoneStatus", GetType(My.Resources.EnumResource))> ZoneStatus = 408
    <LocalizedDescription("AreaStatus", GetType(My.Resources.EnumResource))> AreaStatus = 409

    <LocalizedDescription("SystemStatus", GetType(My.Resources.EnumResource))> SystemStatus = 411

    <LocalizedDescription("SensorReset", GetType(My.Resources.EnumResource))> SensorReset = 412
    ''' <summary>
    ''' Locking or unlocking every door of an E-Plex door group at once; logged, not sent to a
    ''' panel.
    ''' </summary>
    <LocalizedDescription("DoorsGroupLock", GetType(My.Resources.EnumResource))> DoorsGroupLock = 413
    ''' <summary>
    ''' DoorsGroupUnlock (414) is the highest code in the enum; a check such as value &gt;= 401
    ''' therefore also picks up the two door-group codes, not only the area and zone commands.
    ''' </summary>
    <LocalizedDescription("DoorsGroupUnlock", GetType(My.Resources.EnumResource))> DoorsGroupUnlock = 414
    ''End Intrusion Enums
#End Region

End Enum
End Namespace
