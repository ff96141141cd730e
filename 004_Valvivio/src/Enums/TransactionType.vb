Namespace Enums
''' <summary>
''' Each member's number is its code, so the numbers cannot be renumbered the way a plain list
''' could. Any code stored or exchanged as a number would silently take a different meaning. The
''' underlying type is the VB default, Integer. It has to stay at least 16 bits wide, because the
''' codes reach 429 and a Byte stops at 255.
''' </summary>
Public Enum TransactionType
    ''' <summary>
    ''' No member has the value 0. A TransactionType field that was never assigned holds 0, which
    ''' matches no name here. ToString on it gives "0", and Enum.IsDefined returns False.
    ''' </summary>
    <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))> AccessGranted = 1
    ''' <summary>
    ''' Denials are spread across the table: 2, 26 to 30, 37, 38, 81 to 83, 158 and 410. A check
    ''' such as "is this any kind of denial" cannot be a single numeric range. It has to list each
    ''' code.
    ''' </summary>
    <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))> AccessDenied = 2
    ''' <summary>
    ''' The cleared code comes before the tripped code here, 3 then 4. Paired codes do not follow
    ''' one rule, so a partner code cannot be computed by adding or subtracting 1.
    ''' </summary>
    <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))> AlarmCleared = 3
    ''' <summary>
    ''' AlarmTripped at 4 is one of several alarm codes spread over the table, along with FireAlarm
    ''' at 63, ZoneAlarm at 100 and PartitionInAlarm at 119. By name its only cleared partner is
    ''' AlarmCleared at 3, so tracking this one alarm means setting it on 4 and resetting it on 3
    ''' alone.
    ''' </summary>
    <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))> AlarmTripped = 4
    ''' <summary>
    ''' DoorLockedManual is 11, but its automatic partner DoorLockedAuto is 16, not 12. The manual
    ''' and automatic variants of an action are separate codes with no fixed offset between them.
    ''' </summary>
    <LocalizedDescription("AlarmDuress", GetType(My.Resources.EnumResource))> AlarmDuress = 5
    ''' <summary>
    ''' The manual on code 6 matches the automatic on code 19, which is 13 higher. The manual off
    ''' code 7 matches the automatic off code 18, which is 11 higher. Converting between manual and
    ''' automatic output events needs a lookup for each code.
    ''' </summary>
    <LocalizedDescription("AuxiliaryOutputOnManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnManual = 6
    <LocalizedDescription("AuxiliaryOutputOffManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffManual = 7
    ''' <summary>
    ''' CodeExpired at 8 does not start with AccessDenied, so a name prefix test such as
    ''' ToString().StartsWith("AccessDenied") skips it. The same is true of InvalidCardKeypadCode at
    ''' 39 and CardandPINDoNotMatch at 40.
    ''' </summary>
    <LocalizedDescription("CodeExpired", GetType(My.Resources.EnumResource))> CodeExpired = 8
    ''' <summary>
    ''' No member is a plain door-open code. The open states are DoorHeldOpen at 10, RTEDoorOpen at
    ''' 46 and OpenedfromInside at 420, so a door-open check set against DoorClosed at 9 has to name
    ''' all three.
    ''' </summary>
    <LocalizedDescription("DoorClosed", GetType(My.Resources.EnumResource))> DoorClosed = 9
    <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))> DoorHeldOpen = 10
    ''' <summary>
    ''' The manual door pair runs locked then unlocked, 11 then 12, and the automatic pair keeps the
    ''' same order at 16 then 17.
    ''' </summary>
    <LocalizedDescription("DoorLockedManual", GetType(My.Resources.EnumResource))> DoorLockedManual = 11
    ''' <summary>
    ''' Off comes before on for the automatic auxiliary output, 18 then 19. The manual pair runs the
    ''' other way, with on at 6 and off at 7.
    ''' </summary>
    <LocalizedDescription("DoorUnlockedManual", GetType(My.Resources.EnumResource))> DoorUnlockedManual = 12
    ''' <summary>
    ''' Code 13 is unused. CType(13, TransactionType) still converts without error, but
    ''' Enum.IsDefined returns False and ToString gives "13". TroubleOpen at 14 and TroubleShort at
    ''' 15 are separate from the general Trouble at 66 and ZoneTrouble at 173.
    ''' </summary>
    <LocalizedDescription("TroubleOpen", GetType(My.Resources.EnumResource))> TroubleOpen = 14
    <LocalizedDescription("TroubleShort", GetType(My.Resources.EnumResource))> TroubleShort = 15
    <LocalizedDescription("DoorLockedAuto", GetType(My.Resources.EnumResource))> DoorLockedAuto = 16
    <LocalizedDescription("DoorUnlockedAuto", GetType(My.Resources.EnumResource))> DoorUnlockedAuto = 17
    ''' <summary>
    ''' The low bit cannot stand for on or off. Manual on is even at 6, but automatic on is odd at
    ''' 19.
    ''' </summary>
    <LocalizedDescription("AuxiliaryOutputOffAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffAuto = 18
    <LocalizedDescription("AuxiliaryOutputOnAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnAuto = 19
    ''' <summary>
    ''' Codes 20 and 21 are unused. TimedUnlockOn at 22 and TimedUnlockOff at 23 pair only with each
    ''' other. TimedPassageModeEnd at 324 is its own code and has no start member.
    ''' </summary>
    <LocalizedDescription("TimedUnlockOn", GetType(My.Resources.EnumResource))> TimedUnlockOn = 22
    <LocalizedDescription("TimedUnlockOff", GetType(My.Resources.EnumResource))> TimedUnlockOff = 23
    ''' <summary>
    ''' Grants with extra conditions, 24, 25, 61, 79 and 80, are distinct from plain AccessGranted
    ''' at 1. A test for "any grant" needs all of them.
    ''' </summary>
    <LocalizedDescription("AccessGrantedwithIOUnsecured", GetType(My.Resources.EnumResource))> AccessGrantedwithIOUnsecured = 24
    ''' <summary>
    ''' AccessGrantedwithIOSecured at 25 sits directly below the first denial run, 26 to 30. A range
    ''' test from 24 to 30 would mix two grants with five denials.
    ''' </summary>
    <LocalizedDescription("AccessGrantedwithIOSecured", GetType(My.Resources.EnumResource))> AccessGrantedwithIOSecured = 25
    ''' <summary>
    ''' 26 to 30 is the only run of five denials in a row. A range test over it covers just these
    ''' five and misses the other denial codes listed on AccessDenied.
    ''' </summary>
    <LocalizedDescription("AccessDeniedCardNotInACU", GetType(My.Resources.EnumResource))> AccessDeniedCardNotInACU = 26
    <LocalizedDescription("AccessDeniedTimeZoneViolation", GetType(My.Resources.EnumResource))> AccessDeniedTimeZoneViolation = 27
    <LocalizedDescription("AccessDeniedDoorViolation", GetType(My.Resources.EnumResource))> AccessDeniedDoorViolation = 28
    <LocalizedDescription("AccessDeniedCardArchived", GetType(My.Resources.EnumResource))> AccessDeniedCardArchived = 29
    ''' <summary>
    ''' AccessDeniedAntipassback at 30 is a denial, but AccessGrantedwithAntipassbackViolation at 61
    ''' is a grant. A test for names containing "Antipassback" catches both, so it cannot tell a
    ''' grant from a denial.
    ''' </summary>
    <LocalizedDescription("AccessDeniedAntipassback", GetType(My.Resources.EnumResource))> AccessDeniedAntipassback = 30
    ''' <summary>
    ''' TimeZoneOn at 31 comes before TimeZoneOff at 32. TimeZoneOnFPI at 33 and
    ''' TimeZoneTriggeredByAuxiliaryInput at 72 have no off partner.
    ''' </summary>
    <LocalizedDescription("TimeZoneOn", GetType(My.Resources.EnumResource))> TimeZoneOn = 31
    <LocalizedDescription("TimeZoneOff", GetType(My.Resources.EnumResource))> TimeZoneOff = 32
    ''' <summary>
    ''' TimeZoneOnFPI at 33 and TimeZoneWaitingForFPI at 43 are separate codes from TimeZoneOn at
    ''' 31.
    ''' </summary>
    <LocalizedDescription("TimeZoneOnFPI", GetType(My.Resources.EnumResource))> TimeZoneOnFPI = 33
    ''' <summary>
    ''' PanelClearMemory at 34 and PanelReset at 35 are separate from ResetDefaults at 355, so any
    ''' search for reset codes has to name 35 and 355 separately.
    ''' </summary>
    <LocalizedDescription("PanelClearMemory", GetType(My.Resources.EnumResource))> PanelClearMemory = 34
    <LocalizedDescription("PanelReset", GetType(My.Resources.EnumResource))> PanelReset = 35
    ''' <summary>
    ''' TransactionBufferOverflow at 36 is a single code with no cleared partner anywhere in the
    ''' table.
    ''' </summary>
    <LocalizedDescription("TransactionBufferOverflow", GetType(My.Resources.EnumResource))> TransactionBufferOverflow = 36
    ''' <summary>
    ''' The PIN denials at 37 and 38 are split from the 26 to 30 denial run by the unrelated codes
    ''' 31 to 36.
    ''' </summary>
    <LocalizedDescription("AccessDeniedPINNotInACU", GetType(My.Resources.EnumResource))> AccessDeniedPINNotInACU = 37
    <LocalizedDescription("AccessDeniedPINCardOnlyMode", GetType(My.Resources.EnumResource))> AccessDeniedPINCardOnlyMode = 38
    ''' <summary>
    ''' InvalidCardKeypadCode at 39 and CardandPINDoNotMatch at 40 sit next to the PIN denials but
    ''' lack the AccessDenied prefix. Neither their numbers nor their names place them in a denial
    ''' check; only an explicit list that names them does.
    ''' </summary>
    <LocalizedDescription("InvalidCardKeypadCode", GetType(My.Resources.EnumResource))> InvalidCardKeypadCode = 39
    <LocalizedDescription("CardandPINDoNotMatch", GetType(My.Resources.EnumResource))> CardandPINDoNotMatch = 40
    ''' <summary>
    ''' TempCardActivated at 41 and TempCardDeactivated at 42 differ from TemporaryCardCancelled at
    ''' 428 and TemporaryCardCancelFailed at 429, which spell the word out. A name match on
    ''' "TempCard" finds only 41 and 42.
    ''' </summary>
    <LocalizedDescription("TempCardActivated", GetType(My.Resources.EnumResource))> TempCardActivated = 41
    <LocalizedDescription("TempCardDeactivated", GetType(My.Resources.EnumResource))> TempCardDeactivated = 42
    <LocalizedDescription("TimeZoneWaitingForFPI", GetType(My.Resources.EnumResource))> TimeZoneWaitingForFPI = 43
    ''' <summary>
    ''' The manual auxiliary input pair runs disarmed then armed, 44 then 45, and the automatic pair
    ''' keeps that order at 52 and 53. The supervised inputs do not: manual runs disarmed 50 then
    ''' armed 51, but automatic runs armed 54 then disarmed 55.
    ''' </summary>
    <LocalizedDescription("AuxiliaryInputDisarmedManual", GetType(My.Resources.EnumResource))> AuxiliaryInputDisarmedManual = 44
    <LocalizedDescription("AuxiliaryInputArmedManual", GetType(My.Resources.EnumResource))> AuxiliaryInputArmedManual = 45
    <LocalizedDescription("RTEDoorOpen", GetType(My.Resources.EnumResource))> RTEDoorOpen = 46
    ''' <summary>
    ''' TimeZoneOnManual at 48 is 17 above TimeZoneOn at 31, and TimeZoneOffManual at 49 is 17 above
    ''' TimeZoneOff at 32. This fixed offset holds for these two pairs only.
    ''' </summary>
    <LocalizedDescription("TimeZoneOnManual", GetType(My.Resources.EnumResource))> TimeZoneOnManual = 48
    <LocalizedDescription("TimeZoneOffManual", GetType(My.Resources.EnumResource))> TimeZoneOffManual = 49
    <LocalizedDescription("SupervisedInputDisarmedManual", GetType(My.Resources.EnumResource))> SupervisedInputDisarmedManual = 50
    <LocalizedDescription("SupervisedInputArmedManual", GetType(My.Resources.EnumResource))> SupervisedInputArmedManual = 51
    <LocalizedDescription("AuxiliaryInputDisarmedAuto", GetType(My.Resources.EnumResource))> AuxiliaryInputDisarmedAuto = 52
    <LocalizedDescription("AuxiliaryInputArmedAuto", GetType(My.Resources.EnumResource))> AuxiliaryInputArmedAuto = 53
    ''' <summary>
    ''' SupervisedInputArmedAuto at 54 is even, but SupervisedInputArmedManual at 51 is odd. Parity
    ''' therefore cannot mark armed or disarmed; the armed input codes are 45, 51, 53 and 54.
    ''' </summary>
    <LocalizedDescription("SupervisedInputArmedAuto", GetType(My.Resources.EnumResource))> SupervisedInputArmedAuto = 54
    <LocalizedDescription("SupervisedInputDisarmedAuto", GetType(My.Resources.EnumResource))> SupervisedInputDisarmedAuto = 55
    ''' <summary>
    ''' The floor codes put the automatic pair first, at 56 and 57, and the manual pair after it, at
    ''' 58 and 59, with secured before unsecured in each. The door codes are the other way round,
    ''' with manual at 11 and 12 before automatic at 16 and 17.
    ''' </summary>
    <LocalizedDescription("FloorSecuredAuto", GetType(My.Resources.EnumResource))> FloorSecuredAuto = 56
    <LocalizedDescription("FloorUnsecuredAuto", GetType(My.Resources.EnumResource))> FloorUnsecuredAuto = 57
    <LocalizedDescription("FloorSecuredManual", GetType(My.Resources.EnumResource))> FloorSecuredManual = 58
    <LocalizedDescription("FloorUnsecuredManual", GetType(My.Resources.EnumResource))> FloorUnsecuredManual = 59
    ''' <summary>
    ''' Present3TriggeredByCard at 60 stands alone between the floor codes and the antipassback
    ''' grant, with no partner member.
    ''' </summary>
    <LocalizedDescription("Present3TriggeredByCard", GetType(My.Resources.EnumResource))> Present3TriggeredByCard = 60
    <LocalizedDescription("AccessGrantedwithAntipassbackViolation", GetType(My.Resources.EnumResource))> AccessGrantedwithAntipassbackViolation = 61
    ''' <summary>
    ''' This failure code pairs by name with ACUMasterCommsRestore at 73, which is 11 higher. The
    ''' partner sits far away, not next to it.
    ''' </summary>
    <LocalizedDescription("ACUMasterCommsFailure", GetType(My.Resources.EnumResource))> ACUMasterCommsFailure = 62
    ''' <summary>
    ''' FireAlarm 63, Priority2Alarm 64 and SupervisoryAlarm 65 have no restored members. A name
    ''' test for "Fire" matches exactly five codes: 63, 109, 110, 145 and 146.
    ''' </summary>
    <LocalizedDescription("FireAlarm", GetType(My.Resources.EnumResource))> FireAlarm = 63
    <LocalizedDescription("Priority2Alarm", GetType(My.Resources.EnumResource))> Priority2Alarm = 64
    <LocalizedDescription("SupervisoryAlarm", GetType(My.Resources.EnumResource))> SupervisoryAlarm = 65
    ''' <summary>
    ''' Trouble at 66 is a general code, separate from the specific trouble codes such as 14, 15,
    ''' 173 and the panel troubles from 122 on.
    ''' </summary>
    <LocalizedDescription("Trouble", GetType(My.Resources.EnumResource))> Trouble = 66
    ''' <summary>
    ''' UtilityStatus 67, ControlState 68 and DisableState 69 name a state but not its value, so the
    ''' code alone carries no on or off.
    ''' </summary>
    <LocalizedDescription("UtilityStatus", GetType(My.Resources.EnumResource))> UtilityStatus = 67
    <LocalizedDescription("ControlState", GetType(My.Resources.EnumResource))> ControlState = 68
    <LocalizedDescription("DisableState", GetType(My.Resources.EnumResource))> DisableState = 69
    ''' <summary>
    ''' HolidayActivated 70 comes before HolidayDeactivated 71, the same order as TempCardActivated
    ''' and TempCardDeactivated at 41 and 42.
    ''' </summary>
    <LocalizedDescription("HolidayActivated", GetType(My.Resources.EnumResource))> HolidayActivated = 70
    <LocalizedDescription("HolidayDeactivated", GetType(My.Resources.EnumResource))> HolidayDeactivated = 71
    <LocalizedDescription("TimeZoneTriggeredByAuxiliaryInput", GetType(My.Resources.EnumResource))> TimeZoneTriggeredByAuxiliaryInput = 72
    <LocalizedDescription("ACUMasterCommsRestore", GetType(My.Resources.EnumResource))> ACUMasterCommsRestore = 73
    ''' <summary>
    ''' The underscore in ECM_GCMTrouble and ECM_GCMMessageTrouble is part of both the member name
    ''' and the key string. The same is true of RTC_SRAMBatteryOK and RTC_SRAMBatteryFAILED at 155
    ''' and 156.
    ''' </summary>
    <LocalizedDescription("ECM_GCMTrouble", GetType(My.Resources.EnumResource))> ECM_GCMTrouble = 74
    <LocalizedDescription("ECM_GCMMessageTrouble", GetType(My.Resources.EnumResource))> ECM_GCMMessageTrouble = 75
    ''' <summary>
    ''' ReaderCommunicationFailure at 76 has no member named as its restore. The names starting with
    ''' Reader are at 76, 77, 78, 160 and 163.
    ''' </summary>
    <LocalizedDescription("ReaderCommunicationFailure", GetType(My.Resources.EnumResource))> ReaderCommunicationFailure = 76
    ''' <summary>
    ''' ReaderTamperAlarm is 77, but the matching ReaderTamperCleared is 163. ReaderRestored at 78
    ''' is a separate code.
    ''' </summary>
    <LocalizedDescription("ReaderTamperAlarm", GetType(My.Resources.EnumResource))> ReaderTamperAlarm = 77
    <LocalizedDescription("ReaderRestored", GetType(My.Resources.EnumResource))> ReaderRestored = 78
    ''' <summary>
    ''' The dual custody codes 79 to 83 form one run: two grants at 79 and 80, then three denials
    ''' from 81 to 83. Only a split between 80 and 81 keeps grants and denials apart.
    ''' </summary>
    <LocalizedDescription("AccessGrantedDualCustody", GetType(My.Resources.EnumResource))> AccessGrantedDualCustody = 79
    <LocalizedDescription("AccessGrantedDualCustodyWaiting", GetType(My.Resources.EnumResource))> AccessGrantedDualCustodyWaiting = 80
    <LocalizedDescription("AccessDeniedDualCustodyMismatch", GetType(My.Resources.EnumResource))> AccessDeniedDualCustodyMismatch = 81
    <LocalizedDescription("AccessDeniedDualCustodyTimeout", GetType(My.Resources.EnumResource))> AccessDeniedDualCustodyTimeout = 82
    <LocalizedDescription("AccessDeniedDualCustodyInvalid", GetType(My.Resources.EnumResource))> AccessDeniedDualCustodyInvalid = 83
    ''' <summary>
    ''' The restore code comes first here, 91, before the failure at 92. The same holds for
    ''' CommsRestored at 97 and CommsFailure at 98. ZoneAlarm at 100 and ZoneAlarmRestored at 101
    ''' run the opposite way.
    ''' </summary>
    <LocalizedDescription("IOCommCardRestore", GetType(My.Resources.EnumResource))> IOCommCardRestore = 91
    ''' <summary>
    ''' Codes 84 to 90 are unused, so raw values in that range convert but are not defined members.
    ''' </summary>
    <LocalizedDescription("IOCommCardFailure", GetType(My.Resources.EnumResource))> IOCommCardFailure = 92
    ''' <summary>
    ''' AutoCharge at 93 stands alone, and 94 to 96 are unused before CommsRestored at 97.
    ''' </summary>
    <LocalizedDescription("AutoCharge", GetType(My.Resources.EnumResource))> AutoCharge = 93
    ''' <summary>
    ''' A StartsWith("Comms") test on names finds just 97, 98 and 99. A Contains("Comms") test also
    ''' finds 62, 73, 164 and 165.
    ''' </summary>
    <LocalizedDescription("CommsRestored", GetType(My.Resources.EnumResource))> CommsRestored = 97
    <LocalizedDescription("CommsFailure", GetType(My.Resources.EnumResource))> CommsFailure = 98
    <LocalizedDescription("CommsErrorPreWarning", GetType(My.Resources.EnumResource))> CommsErrorPreWarning = 99
    ''' <summary>
    ''' The zone codes from 100 to 107 come in event and restored pairs. In each pair the event is
    ''' even and the restored code is the next odd number, for example ZoneTamper 102 and
    ''' ZoneTamperRestored 103. This holds only inside this block.
    ''' </summary>
    <LocalizedDescription("ZoneAlarm", GetType(My.Resources.EnumResource))> ZoneAlarm = 100
    ''' <summary>
    ''' ZoneAlarmRestored at 101 is the odd partner of 100. ZoneOpen at 106 pairs with ZoneRestored
    ''' at 107, whose name drops the word Open.
    ''' </summary>
    <LocalizedDescription("ZoneAlarmRestored", GetType(My.Resources.EnumResource))> ZoneAlarmRestored = 101
    <LocalizedDescription("ZoneTamper", GetType(My.Resources.EnumResource))> ZoneTamper = 102
    <LocalizedDescription("ZoneTamperRestored", GetType(My.Resources.EnumResource))> ZoneTamperRestored = 103
    <LocalizedDescription("ZoneFault", GetType(My.Resources.EnumResource))> ZoneFault = 104
    <LocalizedDescription("ZoneFaultRestored", GetType(My.Resources.EnumResource))> ZoneFaultRestored = 105
    <LocalizedDescription("ZoneOpen", GetType(My.Resources.EnumResource))> ZoneOpen = 106
    <LocalizedDescription("ZoneRestored", GetType(My.Resources.EnumResource))> ZoneRestored = 107
    ''' <summary>
    ''' DuressAlarm at 108 is a different code from AlarmDuress at 5. A duress check has to test
    ''' both, because neither name is a prefix of the other.
    ''' </summary>
    <LocalizedDescription("DuressAlarm", GetType(My.Resources.EnumResource))> DuressAlarm = 108
    ''' <summary>
    ''' From 109 to 114 the key alarms pair the opposite way to the zone block: the alarm is odd and
    ''' its restore is the next even number, as with FireKeyAlarm 109 and FireKeyAlarmRestored 110.
    ''' DuressAlarm at 108 has no restore and shifts the parity.
    ''' </summary>
    <LocalizedDescription("FireKeyAlarm", GetType(My.Resources.EnumResource))> FireKeyAlarm = 109
    <LocalizedDescription("FireKeyAlarmRestored", GetType(My.Resources.EnumResource))> FireKeyAlarmRestored = 110
    <LocalizedDescription("AuxiliaryKeyAlarm", GetType(My.Resources.EnumResource))> AuxiliaryKeyAlarm = 111
    <LocalizedDescription("AuxiliaryKeyAlarmRestored", GetType(My.Resources.EnumResource))> AuxiliaryKeyAlarmRestored = 112
    <LocalizedDescription("PanicKeyAlarm", GetType(My.Resources.EnumResource))> PanicKeyAlarm = 113
    <LocalizedDescription("PanicKeyAlarmRestored", GetType(My.Resources.EnumResource))> PanicKeyAlarmRestored = 114
    ''' <summary>
    ''' The partition states 115 to 120 do not come in pairs. PartitionNotReady at 116 does not mean
    ''' the restore of 115.
    ''' </summary>
    <LocalizedDescription("PartitionReady", GetType(My.Resources.EnumResource))> PartitionReady = 115
    <LocalizedDescription("PartitionNotReady", GetType(My.Resources.EnumResource))> PartitionNotReady = 116
    ''' <summary>
    ''' PartitionArmed at 117 and PartitionDisarmed at 120 are three apart, with the force-arm and
    ''' alarm states between them.
    ''' </summary>
    <LocalizedDescription("PartitionArmed", GetType(My.Resources.EnumResource))> PartitionArmed = 117
    <LocalizedDescription("PartitionInReadyToForceArm", GetType(My.Resources.EnumResource))> PartitionInReadyToForceArm = 118
    <LocalizedDescription("PartitionInAlarm", GetType(My.Resources.EnumResource))> PartitionInAlarm = 119
    <LocalizedDescription("PartitionDisarmed", GetType(My.Resources.EnumResource))> PartitionDisarmed = 120
    ''' <summary>
    ''' FailedToArm at 121 has no Partition in its name, so a name match on "Partition" leaves it
    ''' out.
    ''' </summary>
    <LocalizedDescription("FailedToArm", GetType(My.Resources.EnumResource))> FailedToArm = 121
    ''' <summary>
    ''' From 122 to 131 each trouble code is even and its restored code is the next odd number, as
    ''' with PanelBatteryTrouble 122 and PanelBatteryTroubleRestored 123.
    ''' </summary>
    <LocalizedDescription("PanelBatteryTrouble", GetType(My.Resources.EnumResource))> PanelBatteryTrouble = 122
    <LocalizedDescription("PanelBatteryTroubleRestored", GetType(My.Resources.EnumResource))> PanelBatteryTroubleRestored = 123
    <LocalizedDescription("PanelACTrouble", GetType(My.Resources.EnumResource))> PanelACTrouble = 124
    ''' <summary>
    ''' PanelACRestored at 125 leaves the word Trouble out of its name, so a name built by appending
    ''' "Restored" to PanelACTrouble matches no member.
    ''' </summary>
    <LocalizedDescription("PanelACRestored", GetType(My.Resources.EnumResource))> PanelACRestored = 125
    <LocalizedDescription("SystemBellTrouble", GetType(My.Resources.EnumResource))> SystemBellTrouble = 126
    <LocalizedDescription("SystemBellTroubleRestored", GetType(My.Resources.EnumResource))> SystemBellTroubleRestored = 127
    <LocalizedDescription("TLMLine1Trouble", GetType(My.Resources.EnumResource))> TLMLine1Trouble = 128
    <LocalizedDescription("TLMLine1TroubleRestored", GetType(My.Resources.EnumResource))> TLMLine1TroubleRestored = 129
    <LocalizedDescription("TLMLine2Trouble", GetType(My.Resources.EnumResource))> TLMLine2Trouble = 130
    <LocalizedDescription("TLMLine2TroubleRestored", GetType(My.Resources.EnumResource))> TLMLine2TroubleRestored = 131
    ''' <summary>
    ''' FTCTrouble at 132 has no restored member, and the single slot it takes flips the pairs after
    ''' it. From 133 to 142 the trouble is odd and the restore even, as with GeneralDeviceLowBattery
    ''' 133 and GeneralDeviceLowBatteryRestored 134.
    ''' </summary>
    <LocalizedDescription("FTCTrouble", GetType(My.Resources.EnumResource))> FTCTrouble = 132
    <LocalizedDescription("GeneralDeviceLowBattery", GetType(My.Resources.EnumResource))> GeneralDeviceLowBattery = 133
    <LocalizedDescription("GeneralDeviceLowBatteryRestored", GetType(My.Resources.EnumResource))> GeneralDeviceLowBatteryRestored = 134
    <LocalizedDescription("WirelessKeyLowBattery", GetType(My.Resources.EnumResource))> WirelessKeyLowBattery = 135
    <LocalizedDescription("WirelessKeyLowBatteryRestored", GetType(My.Resources.EnumResource))> WirelessKeyLowBatteryRestored = 136
    <LocalizedDescription("HandheldKeypadLowBatteryTrouble", GetType(My.Resources.EnumResource))> HandheldKeypadLowBatteryTrouble = 137
    <LocalizedDescription("HandheldKeypadLowBatteryTroubleRestored", GetType(My.Resources.EnumResource))> HandheldKeypadLowBatteryTroubleRestored = 138
    <LocalizedDescription("GeneralSystemTamper", GetType(My.Resources.EnumResource))> GeneralSystemTamper = 139
    <LocalizedDescription("GeneralSystemTamperRestored", GetType(My.Resources.EnumResource))> GeneralSystemTamperRestored = 140
    <LocalizedDescription("HomeAutomationTrouble", GetType(My.Resources.EnumResource))> HomeAutomationTrouble = 141
    <LocalizedDescription("HomeAutomationTroubleRestored", GetType(My.Resources.EnumResource))> HomeAutomationTroubleRestored = 142
    ''' <summary>
    ''' TroubleStatusLEDOn at 143 and TroubleStatusLEDOff at 144 begin with Trouble. A name prefix
    ''' test on "Trouble" finds exactly these two plus 14, 15 and 66.
    ''' </summary>
    <LocalizedDescription("TroubleStatusLEDOn", GetType(My.Resources.EnumResource))> TroubleStatusLEDOn = 143
    <LocalizedDescription("TroubleStatusLEDOff", GetType(My.Resources.EnumResource))> TroubleStatusLEDOff = 144
    ''' <summary>
    ''' FireTroubleAlarm at 145 is odd and its restore at 146 is even, keeping the parity that began
    ''' after 132.
    ''' </summary>
    <LocalizedDescription("FireTroubleAlarm", GetType(My.Resources.EnumResource))> FireTroubleAlarm = 145
    <LocalizedDescription("FireTroubleAlarmRestored", GetType(My.Resources.EnumResource))> FireTroubleAlarmRestored = 146
    ''' <summary>
    ''' ZoneBypass at 147 and ZoneUnbypass at 148 sit outside the zone block from 100 to 107, as do
    ''' the zone codes from 170 to 174.
    ''' </summary>
    <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))> ZoneBypass = 147
    <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))> ZoneUnbypass = 148
    ''' <summary>
    ''' Cleared again comes before tripped, 149 then 150, as with ACUTamperAlarmCleared at 153 and
    ''' ACUTamperAlarmTripped at 154. For ACUCoverOK at 151 and ACUCoverFAILED at 152, the good
    ''' state is the lower code.
    ''' </summary>
    <LocalizedDescription("EarlyPowerFailureAlarmCleared", GetType(My.Resources.EnumResource))> EarlyPowerFailureAlarmCleared = 149
    ''' <summary>
    ''' EarlyPowerFailureAlarmTripped at 150 is separate from PowerFail at 159 and
    ''' ReaderPowerFailBatteryFault at 160.
    ''' </summary>
    <LocalizedDescription("EarlyPowerFailureAlarmTripped", GetType(My.Resources.EnumResource))> EarlyPowerFailureAlarmTripped = 150
    ''' <summary>
    ''' From 149 to 156 the cleared or OK state is always odd, at 149, 151, 153 and 155, and the
    ''' tripped or FAILED state is the next even number.
    ''' </summary>
    <LocalizedDescription("ACUCoverOK", GetType(My.Resources.EnumResource))> ACUCoverOK = 151
    <LocalizedDescription("ACUCoverFAILED", GetType(My.Resources.EnumResource))> ACUCoverFAILED = 152
    <LocalizedDescription("ACUTamperAlarmCleared", GetType(My.Resources.EnumResource))> ACUTamperAlarmCleared = 153
    <LocalizedDescription("ACUTamperAlarmTripped", GetType(My.Resources.EnumResource))> ACUTamperAlarmTripped = 154
    <LocalizedDescription("RTC_SRAMBatteryOK", GetType(My.Resources.EnumResource))> RTC_SRAMBatteryOK = 155
    ''' <summary>
    ''' Code 157 is unused, between this code and AccessDeniedCardInactive at 158.
    ''' </summary>
    <LocalizedDescription("RTC_SRAMBatteryFAILED", GetType(My.Resources.EnumResource))> RTC_SRAMBatteryFAILED = 156
    ''' <summary>
    ''' AccessDeniedCardInactive at 158 is the only denial code between 84 and 409.
    ''' </summary>
    <LocalizedDescription("AccessDeniedCardInactive", GetType(My.Resources.EnumResource))> AccessDeniedCardInactive = 158
    ''' <summary>
    ''' PowerFail at 159 has no restored member.
    ''' </summary>
    <LocalizedDescription("PowerFail", GetType(My.Resources.EnumResource))> PowerFail = 159
    <LocalizedDescription("ReaderPowerFailBatteryFault", GetType(My.Resources.EnumResource))> ReaderPowerFailBatteryFault = 160
    ''' <summary>
    ''' PIMTamperTripped at 161 comes before PIMTamperCleared at 162. That is the reverse of the ACU
    ''' tamper pair at 153 and 154.
    ''' </summary>
    <LocalizedDescription("PIMTamperTripped", GetType(My.Resources.EnumResource))> PIMTamperTripped = 161
    ''' <summary>
    ''' PIMTamperCleared at 162 is followed by ReaderTamperCleared at 163, which belongs to
    ''' ReaderTamperAlarm at 77. These two adjacent cleared codes belong to different devices.
    ''' </summary>
    <LocalizedDescription("PIMTamperCleared", GetType(My.Resources.EnumResource))> PIMTamperCleared = 162
    ''' <summary>
    ''' A tamper check keyed on device has to pair 77 with 163, 153 with 154 and 161 with 162. Each
    ''' pair follows its own order.
    ''' </summary>
    <LocalizedDescription("ReaderTamperCleared", GetType(My.Resources.EnumResource))> ReaderTamperCleared = 163
    ''' <summary>
    ''' The PIM communication pair puts the failure first, 164 then 165. CommsRestored and
    ''' CommsFailure put it second, at 97 and 98.
    ''' </summary>
    <LocalizedDescription("PIMCommsFail", GetType(My.Resources.EnumResource))> PIMCommsFail = 164
    <LocalizedDescription("PIMCommsRestored", GetType(My.Resources.EnumResource))> PIMCommsRestored = 165
    ''' <summary>
    ''' BatteryLowCritical at 166 comes before BatteryOK at 167, so here the problem state is the
    ''' lower code. RTC_SRAMBatteryOK at 155 and its failure at 156 run the other way.
    ''' </summary>
    <LocalizedDescription("BatteryLowCritical", GetType(My.Resources.EnumResource))> BatteryLowCritical = 166
    <LocalizedDescription("BatteryOK", GetType(My.Resources.EnumResource))> BatteryOK = 167
    ''' <summary>
    ''' AreaArmed at 168 and AreaDisarmed at 169 are adjacent, with none of the intermediate states
    ''' that the partition codes have.
    ''' </summary>
    <LocalizedDescription("AreaArmed", GetType(My.Resources.EnumResource))> AreaArmed = 168
    <LocalizedDescription("AreaDisarmed", GetType(My.Resources.EnumResource))> AreaDisarmed = 169
    ''' <summary>
    ''' ZoneLowBattery to ZoneForce, 170 to 174, have no restored members, unlike the zone pairs
    ''' from 100 to 107. ZoneFail at 171 and ZoneFault at 104 are different names and codes.
    ''' </summary>
    <LocalizedDescription("ZoneLowBattery", GetType(My.Resources.EnumResource))> ZoneLowBattery = 170
    <LocalizedDescription("ZoneFail", GetType(My.Resources.EnumResource))> ZoneFail = 171
    <LocalizedDescription("ZoneMissing", GetType(My.Resources.EnumResource))> ZoneMissing = 172
    <LocalizedDescription("ZoneTrouble", GetType(My.Resources.EnumResource))> ZoneTrouble = 173
    <LocalizedDescription("ZoneForce", GetType(My.Resources.EnumResource))> ZoneForce = 174
    ''' <summary>
    ''' SelectedDestination is the only code between 175 and 299.
    ''' </summary>
    <LocalizedDescription("SelectedDestination", GetType(My.Resources.EnumResource))> SelectedDestination = 200
    ''' <summary>
    ''' Codes from 300 upward hold the lock-side events named below, such as deadbolt, privacy, user
    ''' enable and disable, and programming. These codes also have gaps, for example 302, 307, 310,
    ''' 311, 316, 318, 319, 322, 323, 325 to 327 and 329.
    ''' </summary>
    <LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))> Pulse = 300
    ''' <summary>
    ''' KeyOverrideDetected at 301 is followed by the unused 302, before FailedAttemptPenalty at
    ''' 303.
    ''' </summary>
    <LocalizedDescription("KeyOverrideDetected", GetType(My.Resources.EnumResource))> KeyOverrideDetected = 301
    <LocalizedDescription("FailedAttemptPenalty", GetType(My.Resources.EnumResource))> FailedAttemptPenalty = 303
    ''' <summary>
    ''' DeadboltProjected at 304 comes before DeadboltRetracted at 305, and no other member names
    ''' the deadbolt.
    ''' </summary>
    <LocalizedDescription("DeadboltProjected", GetType(My.Resources.EnumResource))> DeadboltProjected = 304
    <LocalizedDescription("DeadboltRetracted", GetType(My.Resources.EnumResource))> DeadboltRetracted = 305
    ''' <summary>
    ''' LowVoltageShutdown at 306, ClockPowerFailure at 308 and CardDeviceError at 309 are single
    ''' events, and 307 between them is unused.
    ''' </summary>
    <LocalizedDescription("LowVoltageShutdown", GetType(My.Resources.EnumResource))> LowVoltageShutdown = 306
    <LocalizedDescription("ClockPowerFailure", GetType(My.Resources.EnumResource))> ClockPowerFailure = 308
    <LocalizedDescription("CardDeviceError", GetType(My.Resources.EnumResource))> CardDeviceError = 309
    ''' <summary>
    ''' The enable and disable codes from 312 onward mostly pair as even and odd, enable first.
    ''' EnableAllUSers at 345, DisableAllUsers at 346 and DeleteAllUsers at 347 break the pattern
    ''' with a third member.
    ''' </summary>
    <LocalizedDescription("EnableRemoteUnlock", GetType(My.Resources.EnumResource))> EnableRemoteUnlock = 312
    <LocalizedDescription("DisableRemoteUnlock", GetType(My.Resources.EnumResource))> DisableRemoteUnlock = 313
    ''' <summary>
    ''' EnableRemoteUnlock 312 and PrivacyEnabled 314 are even, and their disable partners 313 and
    ''' 315 are odd. From 337 the enable codes are odd instead.
    ''' </summary>
    <LocalizedDescription("PrivacyEnabled", GetType(My.Resources.EnumResource))> PrivacyEnabled = 314
    <LocalizedDescription("PrivacyDisabled", GetType(My.Resources.EnumResource))> PrivacyDisabled = 315
    ''' <summary>
    ''' ClockDeviceError at 317 is separate from CardDeviceError at 309, and the codes on either
    ''' side of it, 316, 318 and 319, are unused.
    ''' </summary>
    <LocalizedDescription("ClockDeviceError", GetType(My.Resources.EnumResource))> ClockDeviceError = 317
    ''' <summary>
    ''' DSTStart at 320 and DSTEnd at 321 are followed by the unused 322 and 323.
    ''' </summary>
    <LocalizedDescription("DSTStart", GetType(My.Resources.EnumResource))> DSTStart = 320
    <LocalizedDescription("DSTEnd", GetType(My.Resources.EnumResource))> DSTEnd = 321
    ''' <summary>
    ''' TimedPassageModeEnd at 324 has no start member, and 325 to 327 after it are unused.
    ''' </summary>
    <LocalizedDescription("TimedPassageModeEnd", GetType(My.Resources.EnumResource))> TimedPassageModeEnd = 324
    ''' <summary>
    ''' The lower-case b in LockedbyUser at 328 appears in both the member name and the key.
    ''' </summary>
    <LocalizedDescription("LockedbyUser", GetType(My.Resources.EnumResource))> LockedbyUser = 328
    ''' <summary>
    ''' The start codes at 330 and 332 are even, and their end codes at 331 and 333 are the next odd
    ''' number.
    ''' </summary>
    <LocalizedDescription("StartManualProgrammingMode", GetType(My.Resources.EnumResource))> StartManualProgrammingMode = 330
    <LocalizedDescription("EndManualProgrammingMode", GetType(My.Resources.EnumResource))> EndManualProgrammingMode = 331
    <LocalizedDescription("StartCommunications", GetType(My.Resources.EnumResource))> StartCommunications = 332
    <LocalizedDescription("EndCommunications", GetType(My.Resources.EnumResource))> EndCommunications = 333
    ''' <summary>
    ''' AuditDownload 334, SetDate 335 and SetTime 336 are three single codes. Their odd count means
    ''' the enable and disable pairs after them start on an odd number: EnableAccessUser is 337 and
    ''' DisableAccessUser 338.
    ''' </summary>
    <LocalizedDescription("AuditDownload", GetType(My.Resources.EnumResource))> AuditDownload = 334
    <LocalizedDescription("SetDate", GetType(My.Resources.EnumResource))> SetDate = 335
    <LocalizedDescription("SetTime", GetType(My.Resources.EnumResource))> SetTime = 336
    <LocalizedDescription("EnableAccessUser", GetType(My.Resources.EnumResource))> EnableAccessUser = 337
    <LocalizedDescription("DisableAccessUser", GetType(My.Resources.EnumResource))> DisableAccessUser = 338
    ''' <summary>
    ''' The odd enable, even disable order also holds for 339 and 340, 341 and 342, 343 and 344, and
    ''' 345 and 346.
    ''' </summary>
    <LocalizedDescription("EnableMUnitUser", GetType(My.Resources.EnumResource))> EnableMUnitUser = 339
    <LocalizedDescription("DisableMUnitUser", GetType(My.Resources.EnumResource))> DisableMUnitUser = 340
    <LocalizedDescription("EnableServiceUser", GetType(My.Resources.EnumResource))> EnableServiceUser = 341
    <LocalizedDescription("DisableServiceUser", GetType(My.Resources.EnumResource))> DisableServiceUser = 342
    <LocalizedDescription("EnableGuest", GetType(My.Resources.EnumResource))> EnableGuest = 343
    <LocalizedDescription("DisableGuest", GetType(My.Resources.EnumResource))> DisableGuest = 344
    ''' <summary>
    ''' The attribute key keeps the same capitals as the member name. Any rename has to keep the key
    ''' and the EnumResource entry spelled alike.
    ''' </summary>
    <LocalizedDescription("EnableAllUSers", GetType(My.Resources.EnumResource))> EnableAllUSers = 345
    <LocalizedDescription("DisableAllUsers", GetType(My.Resources.EnumResource))> DisableAllUsers = 346
    ''' <summary>
    ''' DeleteAllUsers at 347 has no partner, and 348 and 349 are unused.
    ''' </summary>
    <LocalizedDescription("DeleteAllUsers", GetType(My.Resources.EnumResource))> DeleteAllUsers = 347
    ''' <summary>
    ''' EnableLockoutMode at 350 is even again, so this pair and EnableManager at 360 go back to
    ''' enable even, disable odd.
    ''' </summary>
    <LocalizedDescription("EnableLockoutMode", GetType(My.Resources.EnumResource))> EnableLockoutMode = 350
    <LocalizedDescription("DisableLockoutMode", GetType(My.Resources.EnumResource))> DisableLockoutMode = 351
    ''' <summary>
    ''' The setting codes from 352 to 358 are single events with no paired member.
    ''' </summary>
    <LocalizedDescription("SetUnlockTime", GetType(My.Resources.EnumResource))> SetUnlockTime = 352
    <LocalizedDescription("SetTamperLimit", GetType(My.Resources.EnumResource))> SetTamperLimit = 353
    <LocalizedDescription("SetTamperPenalty", GetType(My.Resources.EnumResource))> SetTamperPenalty = 354
    <LocalizedDescription("ResetDefaults", GetType(My.Resources.EnumResource))> ResetDefaults = 355
    <LocalizedDescription("ManualDiagnostic", GetType(My.Resources.EnumResource))> ManualDiagnostic = 356
    <LocalizedDescription("SetBuzzerVolume", GetType(My.Resources.EnumResource))> SetBuzzerVolume = 357
    <LocalizedDescription("SetPassageModeDuration", GetType(My.Resources.EnumResource))> SetPassageModeDuration = 358
    ''' <summary>
    ''' MasterComboChange at 359 sits between the settings run and EnableManager at 360.
    ''' </summary>
    <LocalizedDescription("MasterComboChange", GetType(My.Resources.EnumResource))> MasterComboChange = 359
    <LocalizedDescription("EnableManager", GetType(My.Resources.EnumResource))> EnableManager = 360
    <LocalizedDescription("DisableManager", GetType(My.Resources.EnumResource))> DisableManager = 361
    ''' <summary>
    ''' ThumbturnPresent at 362 comes before ThumbturnNotPresent at 363.
    ''' </summary>
    <LocalizedDescription("ThumbturnPresent", GetType(My.Resources.EnumResource))> ThumbturnPresent = 362
    <LocalizedDescription("ThumbturnNotPresent", GetType(My.Resources.EnumResource))> ThumbturnNotPresent = 363
    ''' <summary>
    ''' The lock function codes fill 364 to 367, and no other member falls in that range. A range
    ''' test from 364 to 367 inclusive finds exactly these four.
    ''' </summary>
    <LocalizedDescription("LockFunctionEntryLock", GetType(My.Resources.EnumResource))> LockFunctionEntryLock = 364
    <LocalizedDescription("LockFunctionFrontDoorLock", GetType(My.Resources.EnumResource))> LockFunctionFrontDoorLock = 365
    <LocalizedDescription("LockFunctionApartmentCorridorLock", GetType(My.Resources.EnumResource))> LockFunctionApartmentCorridorLock = 366
    <LocalizedDescription("LockFunctionPrivacyLock", GetType(My.Resources.EnumResource))> LockFunctionPrivacyLock = 367
    ''' <summary>
    ''' BootloaderEntry at 368 and PrivilegedUserPassageMode at 369 are single codes with no
    ''' partner.
    ''' </summary>
    <LocalizedDescription("BootloaderEntry", GetType(My.Resources.EnumResource))> BootloaderEntry = 368
    <LocalizedDescription("PrivilegedUserPassageMode", GetType(My.Resources.EnumResource))> PrivilegedUserPassageMode = 369
    ''' <summary>
    ''' LatchHoldbackwithKey at 370 and LatchHoldbackOffwithKey at 371 run on then off.
    ''' SwingboltmovedwithKey at 372 pairs by name with SwingboltMoved at 377, five codes higher.
    ''' </summary>
    <LocalizedDescription("LatchHoldbackwithKey", GetType(My.Resources.EnumResource))> LatchHoldbackwithKey = 370
    <LocalizedDescription("LatchHoldbackOffwithKey", GetType(My.Resources.EnumResource))> LatchHoldbackOffwithKey = 371
    <LocalizedDescription("SwingboltmovedwithKey", GetType(My.Resources.EnumResource))> SwingboltmovedwithKey = 372
    ''' <summary>
    ''' Each timeout code sits just before its own group. This one at 373 comes before the engaged
    ''' and disengaged pair at 374 and 375, and SwingboltEngageRetractTimeout at 376 comes before
    ''' SwingboltMoved at 377.
    ''' </summary>
    <LocalizedDescription("LatchHoldbackEngageDisengageTimeout", GetType(My.Resources.EnumResource))> LatchHoldbackEngageDisengageTimeout = 373
    <LocalizedDescription("LatchHoldbackEngaged", GetType(My.Resources.EnumResource))> LatchHoldbackEngaged = 374
    <LocalizedDescription("LatchHoldbackDisengaged", GetType(My.Resources.EnumResource))> LatchHoldbackDisengaged = 375
    <LocalizedDescription("SwingboltEngageRetractTimeout", GetType(My.Resources.EnumResource))> SwingboltEngageRetractTimeout = 376
    <LocalizedDescription("SwingboltMoved", GetType(My.Resources.EnumResource))> SwingboltMoved = 377
    ''' <summary>
    ''' LatchHoldbackEnabled 378 and LatchHoldbackDisabled 379 are separate from Engaged 374 and
    ''' Disengaged 375. A name prefix test on "LatchHoldback" finds 370, 371, 373, 374, 375, 378 and
    ''' 379, but not 380.
    ''' </summary>
    <LocalizedDescription("LatchHoldbackEnabled", GetType(My.Resources.EnumResource))> LatchHoldbackEnabled = 378
    <LocalizedDescription("LatchHoldbackDisabled", GetType(My.Resources.EnumResource))> LatchHoldbackDisabled = 379
    ''' <summary>
    ''' LocksettoLatchHoldbackfunction at 380 and LocksettoSwingboltfunction at 381 are the only
    ''' names that begin with Lockset.
    ''' </summary>
    <LocalizedDescription("LocksettoLatchHoldbackfunction", GetType(My.Resources.EnumResource))> LocksettoLatchHoldbackfunction = 380
    <LocalizedDescription("LocksettoSwingboltfunction", GetType(My.Resources.EnumResource))> LocksettoSwingboltfunction = 381
    ''' <summary>
    ''' ZACEntered, ZACAccepted and ZACRejected fill 382 to 384, and no other member starts with
    ''' ZAC.
    ''' </summary>
    <LocalizedDescription("ZACEntered", GetType(My.Resources.EnumResource))> ZACEntered = 382
    <LocalizedDescription("ZACAccepted", GetType(My.Resources.EnumResource))> ZACAccepted = 383
    <LocalizedDescription("ZACRejected", GetType(My.Resources.EnumResource))> ZACRejected = 384
    <LocalizedDescription("LockPaged", GetType(My.Resources.EnumResource))> LockPaged = 385
    ''' <summary>
    ''' EmergencyLockdown, EmergencyPassage and CancelEmergency (386 to 388) are separate codes from
    ''' the keypad variants at 403 to 405. The keypad block lists cancel first, while this block
    ''' lists it last.
    ''' </summary>
    <LocalizedDescription("EmergencyLockdown", GetType(My.Resources.EnumResource))> EmergencyLockdown = 386
    ''' <summary>
    ''' Passage is one above lockdown in both emergency blocks, 387 over 386 and 405 over 404. Only
    ''' the cancel code changes position.
    ''' </summary>
    <LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))> EmergencyPassage = 387
    <LocalizedDescription("CancelEmergency", GetType(My.Resources.EnumResource))> CancelEmergency = 388
    ''' <summary>
    ''' Code 389 is unused between CancelEmergency and IndividualLockdown.
    ''' </summary>
    <LocalizedDescription("IndividualLockdown", GetType(My.Resources.EnumResource))> IndividualLockdown = 390
    ''' <summary>
    ''' CancelIndividualCommand at 391 pairs by name with IndividualLockdown at 390. No individual
    ''' passage code sits between or near them.
    ''' </summary>
    <LocalizedDescription("CancelIndividualCommand", GetType(My.Resources.EnumResource))> CancelIndividualCommand = 391
    ''' <summary>
    ''' The lower-case d and n in RFBoarddetected 392 and RFBoardnotdetected 393 appear in both the
    ''' names and the keys.
    ''' </summary>
    <LocalizedDescription("RFBoarddetected", GetType(My.Resources.EnumResource))> RFBoarddetected = 392
    <LocalizedDescription("RFBoardnotdetected", GetType(My.Resources.EnumResource))> RFBoardnotdetected = 393
    ''' <summary>
    ''' ConnectedtoNetwork at 394 has no disconnected partner member.
    ''' </summary>
    <LocalizedDescription("ConnectedtoNetwork", GetType(My.Resources.EnumResource))> ConnectedtoNetwork = 394
    ''' <summary>
    ''' Lockreprogramming at 396 spells programming with a lower-case p, so a case-sensitive test
    ''' for "Programming" finds 330, 331, 395, 406 and 407 but not 396.
    ''' </summary>
    <LocalizedDescription("LockProgramming", GetType(My.Resources.EnumResource))> LockProgramming = 395
    <LocalizedDescription("Lockreprogramming", GetType(My.Resources.EnumResource))> Lockreprogramming = 396
    <LocalizedDescription("LockDiagnostics", GetType(My.Resources.EnumResource))> LockDiagnostics = 397
    ''' <summary>
    ''' Code 398 is unused between LockDiagnostics and ClockUpdated.
    ''' </summary>
    <LocalizedDescription("ClockUpdated", GetType(My.Resources.EnumResource))> ClockUpdated = 399
    <LocalizedDescription("LockStatus", GetType(My.Resources.EnumResource))> LockStatus = 400
    <LocalizedDescription("LockAudit", GetType(My.Resources.EnumResource))> LockAudit = 401
    <LocalizedDescription("RemoteCommandfailed", GetType(My.Resources.EnumResource))> RemoteCommandfailed = 402
    ''' <summary>
    ''' KeypadEmergencyCancel at 403 comes first in the keypad block, ahead of lockdown at 404 and
    ''' passage at 405.
    ''' </summary>
    <LocalizedDescription("KeypadEmergencyCancel", GetType(My.Resources.EnumResource))> KeypadEmergencyCancel = 403
    <LocalizedDescription("KeypadEmergencyLockdown", GetType(My.Resources.EnumResource))> KeypadEmergencyLockdown = 404
    <LocalizedDescription("KeypadEmergencyPassage", GetType(My.Resources.EnumResource))> KeypadEmergencyPassage = 405
    ''' <summary>
    ''' ProgrammingDone at 406 comes before ProgrammingFailed at 407, with success as the lower
    ''' code.
    ''' </summary>
    <LocalizedDescription("ProgrammingDone", GetType(My.Resources.EnumResource))> ProgrammingDone = 406
    <LocalizedDescription("ProgrammingFailed", GetType(My.Resources.EnumResource))> ProgrammingFailed = 407
    <LocalizedDescription("AudituserhasnoProxCard", GetType(My.Resources.EnumResource))> AudituserhasnoProxCard = 408
    <LocalizedDescription("WirelessEmergencynotSupported", GetType(My.Resources.EnumResource))> WirelessEmergencynotSupported = 409
    ''' <summary>
    ''' AccessDeniedIncorrectCredential at 410 is the highest denial code in the table.
    ''' </summary>
    <LocalizedDescription("AccessDeniedIncorrectCredential", GetType(My.Resources.EnumResource))> AccessDeniedIncorrectCredential = 410
    ''' <summary>
    ''' The file failure codes fill 411 to 416, so that range finds all six and no other member.
    ''' </summary>
    <LocalizedDescription("FileOpenFail", GetType(My.Resources.EnumResource))> FileOpenFail = 411
    <LocalizedDescription("FileCloseFail", GetType(My.Resources.EnumResource))> FileCloseFail = 412
    <LocalizedDescription("FileHeaderWriteFail", GetType(My.Resources.EnumResource))> FileHeaderWriteFail = 413
    <LocalizedDescription("FileRecordWriteFail", GetType(My.Resources.EnumResource))> FileRecordWriteFail = 414
    <LocalizedDescription("FileAddUserFail", GetType(My.Resources.EnumResource))> FileAddUserFail = 415
    <LocalizedDescription("FileDeleteUserFail", GetType(My.Resources.EnumResource))> FileDeleteUserFail = 416
    <LocalizedDescription("OTAUnknownCommand", GetType(My.Resources.EnumResource))> OTAUnknownCommand = 417
    <LocalizedDescription("InvalidLRC", GetType(My.Resources.EnumResource))> InvalidLRC = 418
    ''' <summary>
    ''' LockEventUnknown at 419 is a defined member: Enum.IsDefined returns True for it and ToString
    ''' gives its name. An undefined number such as 389 has neither.
    ''' </summary>
    <LocalizedDescription("LockEventUnknown", GetType(My.Resources.EnumResource))> LockEventUnknown = 419
    ''' <summary>
    ''' OpenedfromInside at 420 is the last code before the unused 421 and 422.
    ''' </summary>
    <LocalizedDescription("OpenedfromInside", GetType(My.Resources.EnumResource))> OpenedfromInside = 420
    ''' <summary>
    ''' Codes 421 and 422 are unused, as are 425 to 427 further on.
    ''' </summary>
    <LocalizedDescription("ResidentLockoutModeEnabled", GetType(My.Resources.EnumResource))> ResidentLockoutModeEnabled = 423
    ''' <summary>
    ''' ResidentLockoutModeEnabled 423 and ResidentLockoutModeDisabled 424 are separate from
    ''' EnableLockoutMode 350 and DisableLockoutMode 351. Their names put Enabled at the end, so a
    ''' name prefix test on "Enable" misses them.
    ''' </summary>
    <LocalizedDescription("ResidentLockoutModeDisabled", GetType(My.Resources.EnumResource))> ResidentLockoutModeDisabled = 424
    ''' <summary>
    ''' TemporaryCardCancelled at 428 comes before TemporaryCardCancelFailed at 429, with success as
    ''' the lower code, in the same order as ProgrammingDone 406 before ProgrammingFailed 407.
    ''' </summary>
    <LocalizedDescription("TemporaryCardCancelled", GetType(My.Resources.EnumResource))> TemporaryCardCancelled = 428
    ''' <summary>
    ''' 429 is the highest code. Any new code above it still fits the Integer underlying type.
    ''' </summary>
    <LocalizedDescription("TemporaryCardCancelFailed", GetType(My.Resources.EnumResource))> TemporaryCardCancelFailed = 429
End Enum
End Namespace
