Namespace Enums
	''' <summary>
	''' Operations run from 72 to 123 with no gaps. Every label key matches its member name except
	''' EmergencyLockDown, whose key is EmergencyLockdown.
	''' </summary>
	Public Enum EPlexOperation
		''' <summary>
		''' Numbering starts at 72, so an unset EPlexOperation field holds 0, which names no member;
		''' ToString on it returns "0" and Enum.IsDefined returns False.
		''' </summary>
		<LocalizedDescription("RFboardJoinON", GetType(My.Resources.EnumResource))>
		RFboardJoinON = 72
		<LocalizedDescription("RFboardJoinOff", GetType(My.Resources.EnumResource))>
		RFboardJoinOff = 73
		''' <summary>
		''' RFboardDestroyNetwork at 74 follows the join on and join off pair at 72 and 73.
		''' </summary>
		<LocalizedDescription("RFboardDestroyNetwork", GetType(My.Resources.EnumResource))>
		RFboardDestroyNetwork = 74
		<LocalizedDescription("ProgramLock", GetType(My.Resources.EnumResource))>
		ProgramLock = 75
		<LocalizedDescription("GetLockStatus", GetType(My.Resources.EnumResource))>
		GetLockStatus = 76
		''' <summary>
		''' Individual commands run 77 to 80 and emergency commands 81 to 83, the same seven that
		''' the keypad members mirror at 91 to 97.
		''' </summary>
		<LocalizedDescription("IndividualUnlock", GetType(My.Resources.EnumResource))>
		IndividualUnlock = 77
		<LocalizedDescription("IndividualLockdown", GetType(My.Resources.EnumResource))>
		IndividualLockdown = 78
		''' <summary>
		''' 79 to 83 here reuse the numbers of the dual-custody codes in DoorTransactions.
		''' </summary>
		<LocalizedDescription("IndividualPassage", GetType(My.Resources.EnumResource))>
		IndividualPassage = 79
		<LocalizedDescription("IndividualPassageOrLockdownCancel", GetType(My.Resources.EnumResource))>
		IndividualPassageOrLockdownCancel = 80
		<LocalizedDescription("EmergencyLockdown", GetType(My.Resources.EnumResource))>
		EmergencyLockDown = 81
		<LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))>
		EmergencyPassage = 82
		<LocalizedDescription("EmergencyNormal", GetType(My.Resources.EnumResource))>
		EmergencyNormal = 83
		''' <summary>
		''' SetDateTime, PageLock and GetLockAudit at 84 to 86 sit between the emergency commands
		''' and the first gateway and router pair at 87.
		''' </summary>
		<LocalizedDescription("SetDateTime", GetType(My.Resources.EnumResource))>
		SetDateTime = 84
		<LocalizedDescription("PageLock", GetType(My.Resources.EnumResource))>
		PageLock = 85
		<LocalizedDescription("GetLockAudit", GetType(My.Resources.EnumResource))>
		GetLockAudit = 86
		''' <summary>
		''' Gateway and router actions come in pairs one apart: reboot 87/88, factory reset 89/90,
		''' rename 99/100 and convert 101/102.
		''' </summary>
		<LocalizedDescription("RebootGateway", GetType(My.Resources.EnumResource))>
		RebootGateway = 87
		''' <summary>
		''' Each pair's first member is odd and its second even: 87 and 88, 89 and 90, 99 and 100,
		''' 101 and 102. Adding 1 to the gateway-first member gives the router-first one.
		''' </summary>
		<LocalizedDescription("RebootRouter", GetType(My.Resources.EnumResource))>
		RebootRouter = 88
		<LocalizedDescription("ResetToFactoryGateway", GetType(My.Resources.EnumResource))>
		ResetToFactoryGateway = 89
		<LocalizedDescription("ResetToFactoryRouter", GetType(My.Resources.EnumResource))>
		ResetToFactoryRouter = 90
		''' <summary>
		''' Keypad members mirror the individual and emergency members 14 higher. IndividualUnlock
		''' 77 becomes KeyPadIndividualUnlock 91, and EmergencyNormal 83 becomes
		''' KeyPadEmergencyNormal 97.
		''' </summary>
		<LocalizedDescription("KeyPadIndividualUnlock", GetType(My.Resources.EnumResource))>
		KeyPadIndividualUnlock = 91
		''' <summary>
		''' The keypad block at 91 to 97 and PutLockOutOfService at 98 split the gateway and router
		''' pairs into 87 to 90 and 99 to 102.
		''' </summary>
		<LocalizedDescription("KeyPadIndividualLockdown", GetType(My.Resources.EnumResource))>
		KeyPadIndividualLockdown = 92
		<LocalizedDescription("KeyPadIndividualPassage", GetType(My.Resources.EnumResource))>
		KeyPadIndividualPassage = 93
		<LocalizedDescription("KeyPadIndividualPassageOrLockdownCancel", GetType(My.Resources.EnumResource))>
		KeyPadIndividualPassageOrLockdownCancel = 94
		''' <summary>
		''' This key spells Keypad with a lower-case p and Lockdown with a lower-case d, unlike the
		''' member name; the key for KeyPadEmergencyPassage below also uses Keypad.
		''' </summary>
		<LocalizedDescription("KeypadEmergencyLockdown", GetType(My.Resources.EnumResource))>
		KeyPadEmergencyLockDown = 95
		<LocalizedDescription("KeypadEmergencyPassage", GetType(My.Resources.EnumResource))>
		KeyPadEmergencyPassage = 96
		<LocalizedDescription("KeyPadEmergencyNormal", GetType(My.Resources.EnumResource))>
		KeyPadEmergencyNormal = 97
		<LocalizedDescription("PutLockOutOfService", GetType(My.Resources.EnumResource))>
		PutLockOutOfService = 98
		<LocalizedDescription("RenameGateway", GetType(My.Resources.EnumResource))>
		RenameGateway = 99
		<LocalizedDescription("RenameRouter", GetType(My.Resources.EnumResource))>
		RenameRouter = 100
		<LocalizedDescription("ConvertGatewayToRouter", GetType(My.Resources.EnumResource))>
		ConvertGatewayToRouter = 101
		<LocalizedDescription("ConvertRouterToGateway", GetType(My.Resources.EnumResource))>
		ConvertRouterToGateway = 102
		''' <summary>
		''' Identity requests 103 to 106 and status requests 107 to 110 follow the same order:
		''' gateway, routers, locks, then all devices.
		''' </summary>
		<LocalizedDescription("RequestIdentityoftheGateway", GetType(My.Resources.EnumResource))>
		RequestIdentityoftheGateway = 103
		<LocalizedDescription("RequestIdentityoftheRouters", GetType(My.Resources.EnumResource))>
		RequestIdentityoftheRouters = 104
		<LocalizedDescription("RequestIdentityoftheLocks", GetType(My.Resources.EnumResource))>
		RequestIdentityoftheLocks = 105
		<LocalizedDescription("RequestIdentityofalltheDevices", GetType(My.Resources.EnumResource))>
		RequestIdentityofalltheDevices = 106
		''' <summary>
		''' Each status request is its identity request plus 4: RequestIdentityoftheLocks at 105
		''' maps to RequestStatusoftheLocks at 109, and the all-devices pair is 106 and 110.
		''' </summary>
		<LocalizedDescription("RequestStatusoftheGateway", GetType(My.Resources.EnumResource))>
		RequestStatusoftheGateway = 107
		<LocalizedDescription("RequestStatusoftheRouters", GetType(My.Resources.EnumResource))>
		RequestStatusoftheRouters = 108
		<LocalizedDescription("RequestStatusoftheLocks", GetType(My.Resources.EnumResource))>
		RequestStatusoftheLocks = 109
		<LocalizedDescription("RequestStatusofalltheDevices", GetType(My.Resources.EnumResource))>
		RequestStatusofalltheDevices = 110
		''' <summary>
		''' RequestRSSI at 111 follows the status block, and RequestIdentityStatusandRSSI at 112 is
		''' a single member of its own, not a sum of flags, since this enum has no Flags attribute.
		''' </summary>
		<LocalizedDescription("RequestRSSI", GetType(My.Resources.EnumResource))>
		RequestRSSI = 111
		<LocalizedDescription("RequestIdentityStatusandRSSI", GetType(My.Resources.EnumResource))>
		RequestIdentityStatusandRSSI = 112
		<LocalizedDescription("RequestLockProgrammingReadyStatus", GetType(My.Resources.EnumResource))>
		RequestLockProgrammingReadyStatus = 113
		''' <summary>
		''' ChangeZigbeeChannel at 114 is the last request before the time zone edits begin at 115.
		''' </summary>
		<LocalizedDescription("ChangeZigbeeChannel", GetType(My.Resources.EnumResource))>
		ChangeZigbeeChannel = 114
		''' <summary>
		''' Time zone edits run add, update, delete from 115 to 120. Each is followed by its line
		''' variant one higher.
		''' </summary>
		<LocalizedDescription("AddTimeZone", GetType(My.Resources.EnumResource))>
		AddTimeZone = 115
		''' <summary>
		''' The whole edit sits at an odd value and its line variant at the next even one:
		''' AddTimeZone 115 pairs with AddTimeZoneLine 116, and UpdateTimeZone 117 with
		''' UpdateTimeZoneLine 118.
		''' </summary>
		<LocalizedDescription("AddTimeZoneLine", GetType(My.Resources.EnumResource))>
		AddTimeZoneLine = 116
		<LocalizedDescription("UpdateTimeZone", GetType(My.Resources.EnumResource))>
		UpdateTimeZone = 117
		<LocalizedDescription("UpdateTimeZoneLine", GetType(My.Resources.EnumResource))>
		UpdateTimeZoneLine = 118
		<LocalizedDescription("DeleteTimeZone", GetType(My.Resources.EnumResource))>
		DeleteTimeZone = 119
		<LocalizedDescription("DeleteTimeZoneLine", GetType(My.Resources.EnumResource))>
		DeleteTimeZoneLine = 120
		''' <summary>
		''' RequestCancelTemporaryCard, AcknowledgeDoorAlarm and RequestFirmwareUpgrade close the
		''' range at 121 to 123.
		''' </summary>
		<LocalizedDescription("RequestCancelTemporaryCard", GetType(My.Resources.EnumResource))>
		RequestCancelTemporaryCard = 121
		<LocalizedDescription("AcknowledgeDoorAlarm", GetType(My.Resources.EnumResource))>
		AcknowledgeDoorAlarm = 122
		''' <summary>
		''' No two members share a value, so each number from 72 to 123 maps to exactly one name,
		''' and a member added after this one would take 124 to keep the range gapless.
		''' </summary>
		<LocalizedDescription("RequestFirmwareUpgrade", GetType(My.Resources.EnumResource))>
		RequestFirmwareUpgrade = 123
    End Enum
End Namespace
