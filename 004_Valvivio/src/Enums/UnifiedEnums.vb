' Gathers the enums for IOCB rules, intrusion panels, partitions and zones, lock-down, logging,
' masks, models and network state; all but MaskType and ModelTypes give each member a resource key
' in EnumResource. The transaction enums use explicit codes that interleave across one range: zone
' 100 to 107, panel 108 to 114, partition 115 to 120, panel 121, partition 122 to 140, panel 141
' to 144, partition 145 and 146, zone 147 and 148, zone 170 to 174. The status enums use 600s,
' 800s and 900s, and one number can name different members in different enums, so a code means
' nothing without its enum.
Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    ''' <summary>
    ''' Every value is explicit and contiguous from 0 to 11, with NotUsed as the default. Modes 1 to
    ''' 3 are DelayedOutput, TimedOutput and PulsedOutput. Modes 5 to 7 and 8 to 10 repeat that
    ''' delayed, timed, pulsed order under the DelayedInput and OptionalIO prefixes. RTEMode (4) and
    ''' ManualPulseControl (11) stand apart from the pattern.
    ''' </summary>
    Public Enum IOCBRuleMode
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <LocalizedDescription("DelayedOutput", GetType(My.Resources.EnumResource))>
        DelayedOutput = 1
        <LocalizedDescription("TimedOutput", GetType(My.Resources.EnumResource))>
        TimedOutput = 2
        <LocalizedDescription("PulsedOutput", GetType(My.Resources.EnumResource))>
        PulsedOutput = 3
        <LocalizedDescription("RTEMode", GetType(My.Resources.EnumResource))>
        RTEMode = 4
        <LocalizedDescription("DelayedInputAndOutput", GetType(My.Resources.EnumResource))>
        DelayedInputAndOutput = 5
        <LocalizedDescription("DelayedInputTimedOutput", GetType(My.Resources.EnumResource))>
        DelayedInputTimedOutput = 6
        <LocalizedDescription("DelayedInputPulsedOutput", GetType(My.Resources.EnumResource))>
        DelayedInputPulsedOutput = 7
        <LocalizedDescription("OptionalIODelayedOutput", GetType(My.Resources.EnumResource))>
        OptionalIODelayedOutput = 8
        <LocalizedDescription("OptionalIOTimedOutput", GetType(My.Resources.EnumResource))>
        OptionalIOTimedOutput = 9
        <LocalizedDescription("OptionalIOPulsedOutput", GetType(My.Resources.EnumResource))>
        OptionalIOPulsedOutput = 10
        <LocalizedDescription("ManualPulseControl", GetType(My.Resources.EnumResource))>
        ManualPulseControl = 11
    End Enum

    ''' <summary>
    ''' The codes are sparse. AlarmCleared at 3 matches InputTransactions.AlarmCleared, while 5 and
    ''' 46 appear in no other enum here.
    ''' </summary>
    Public Enum IOCBTransactions
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3
        <LocalizedDescription("AlarmDuress", GetType(My.Resources.EnumResource))>
        AlarmDuress = 5
        <LocalizedDescription("RTEDoorOpen", GetType(My.Resources.EnumResource))>
        RTEDoorOpen = 46
    End Enum

    ''' <summary>
    ''' Output is 0, so an unassigned IOCBType reads as Output rather than Input.
    ''' </summary>
    Public Enum IOCBType
        <LocalizedDescription("Output", GetType(My.Resources.EnumResource))>
        Output = 0
        <LocalizedDescription("Input", GetType(My.Resources.EnumResource))>
        Input = 1
    End Enum

    ''' <summary>
    ''' NotSet at 0 is the default. Ready through Disarmed run 650 to 655 in the same order as
    ''' PartitionReady through PartitionDisarmed at 115 to 120, but the numbers differ. Casting 650
    ''' (Ready) to IntrusionPartitionTransactions therefore names no member.
    ''' </summary>
    Public Enum IntrusionPartitionStatus
        <LocalizedDescription("NotSet", GetType(My.Resources.EnumResource))>
        NotSet = 0
        <LocalizedDescription("Ready", GetType(My.Resources.EnumResource))>
        Ready = 650
        <LocalizedDescription("NotReady", GetType(My.Resources.EnumResource))>
        NotReady = 651
        <LocalizedDescription("SystemArmed", GetType(My.Resources.EnumResource))>
        SystemArmed = 652
        <LocalizedDescription("PartitionIsReadyToForceArm", GetType(My.Resources.EnumResource))>
        PartitionIsReadyToForceArm = 653
        <LocalizedDescription("PartitionInAlarm", GetType(My.Resources.EnumResource))>
        PartitionInAlarm = 654
        <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))>
        Disarmed = 655
        <LocalizedDescription("ExitDelay", GetType(My.Resources.EnumResource))>
        ExitDelay = 656
        <LocalizedDescription("EntryDelay", GetType(My.Resources.EnumResource))>
        EntryDelay = 657
        ''' <summary>
        ''' FailedToArm jumps to 672. The same name appears in IntrusionPanelTransactions at 121,
        ''' not among the partition transactions.
        ''' </summary>
        <LocalizedDescription("FailedToArm", GetType(My.Resources.EnumResource))>
        FailedToArm = 672
        ''' <summary>
        ''' Each trouble event from here pairs with a restore that is exactly one higher: 800 and
        ''' 801, 802 and 803, 806 and 807, and so on up to 842 and 843. FTCTrouble (814) and
        ''' BufferNearFull (816) have no restore member.
        ''' </summary>
        <LocalizedDescription("PanelBatteryTrouble", GetType(My.Resources.EnumResource))>
        PanelBatteryTrouble = 800
        <LocalizedDescription("PanelBatteryTroubleRestored", GetType(My.Resources.EnumResource))>
        PanelBatteryTroubleRestored = 801
        <LocalizedDescription("PanelACTrouble", GetType(My.Resources.EnumResource))>
        PanelACTrouble = 802
        <LocalizedDescription("PanelACRestored", GetType(My.Resources.EnumResource))>
        PanelACRestored = 803
        <LocalizedDescription("SystemBellTrouble", GetType(My.Resources.EnumResource))>
        SystemBellTrouble = 806
        <LocalizedDescription("SystemBellTroubleRestored", GetType(My.Resources.EnumResource))>
        SystemBellTroubleRestored = 807
        <LocalizedDescription("TLMLine1Trouble", GetType(My.Resources.EnumResource))>
        TLMLine1Trouble = 810
        <LocalizedDescription("TLMLine1TroubleRestored", GetType(My.Resources.EnumResource))>
        TLMLine1TroubleRestored = 811
        <LocalizedDescription("TLMLine2Trouble", GetType(My.Resources.EnumResource))>
        TLMLine2Trouble = 812
        <LocalizedDescription("TLMLine2TroubleRestored", GetType(My.Resources.EnumResource))>
        TLMLine2TroubleRestored = 813
        <LocalizedDescription("FTCTrouble", GetType(My.Resources.EnumResource))>
        FTCTrouble = 814
        <LocalizedDescription("BufferNearFull", GetType(My.Resources.EnumResource))>
        BufferNearFull = 816
        <LocalizedDescription("GeneralDeviceLowBattery", GetType(My.Resources.EnumResource))>
        GeneralDeviceLowBattery = 821
        <LocalizedDescription("GeneralDeviceLowBatteryRestored", GetType(My.Resources.EnumResource))>
        GeneralDeviceLowBatteryRestored = 822
        <LocalizedDescription("GeneralSystemTamper", GetType(My.Resources.EnumResource))>
        GeneralSystemTamper = 829
        <LocalizedDescription("GeneralSystemTamperRestored", GetType(My.Resources.EnumResource))>
        GeneralSystemTamperRestored = 830
        ''' <summary>
        ''' TroubleStatus (840, 841) and BufferNearFull have no partition transaction of the same
        ''' name. The partition transactions add wireless key and handheld keypad battery events
        ''' that this enum lacks.
        ''' </summary>
        <LocalizedDescription("TroubleStatus", GetType(My.Resources.EnumResource))>
        TroubleStatus = 840
        <LocalizedDescription("TroubleStatusRestored", GetType(My.Resources.EnumResource))>
        TroubleStatusRestored = 841
        <LocalizedDescription("FireTroubleAlarm", GetType(My.Resources.EnumResource))>
        FireTroubleAlarm = 842
        <LocalizedDescription("FireTroubleAlarmRestored", GetType(My.Resources.EnumResource))>
        FireTroubleAlarmRestored = 843
        ''' <summary>
        ''' Entry is the client's name of EntryDelay. The kinds of partition alarm the client tells
        ''' apart follow from 900.
        ''' </summary>
        <LocalizedDescription("EntryDelay", GetType(My.Resources.EnumResource))>
        Entry = EntryDelay
        ''' <summary>
        ''' Entry shares 657 with EntryDelay and has the same key, so converting 657 to text may
        ''' give either name. AlarmForce through AlarmVerified use 900 to 911 with no gaps.
        ''' IntrusionZoneStatus gives 900 to 902 to Trouble_Alarm, Alarm_InProcess and Alarm_Ready,
        ''' so 900 means AlarmForce only when read as a partition status.
        ''' </summary>
        <LocalizedDescription("AlarmForce", GetType(My.Resources.EnumResource))>
        AlarmForce = 900
        <LocalizedDescription("AlarmExitError", GetType(My.Resources.EnumResource))>
        AlarmExitError = 901
        <LocalizedDescription("AlarmTwoKey", GetType(My.Resources.EnumResource))>
        AlarmTwoKey = 902
        <LocalizedDescription("AlarmExit", GetType(My.Resources.EnumResource))>
        AlarmExit = 903
        <LocalizedDescription("AlarmCrossZone", GetType(My.Resources.EnumResource))>
        AlarmCrossZone = 904
        <LocalizedDescription("AlarmManualFire", GetType(My.Resources.EnumResource))>
        AlarmManualFire = 905
        <LocalizedDescription("AlarmManualPanic", GetType(My.Resources.EnumResource))>
        AlarmManualPanic = 906
        <LocalizedDescription("AlarmAuxiliary", GetType(My.Resources.EnumResource))>
        AlarmAuxiliary = 907
        <LocalizedDescription("AlarmTamper", GetType(My.Resources.EnumResource))>
        AlarmTamper = 908
        <LocalizedDescription("AlarmProgramAndTwo", GetType(My.Resources.EnumResource))>
        AlarmProgramAndTwo = 909
        <LocalizedDescription("AlarmDuringProgram", GetType(My.Resources.EnumResource))>
        AlarmDuringProgram = 910
        <LocalizedDescription("AlarmVerified", GetType(My.Resources.EnumResource))>
        AlarmVerified = 911
    End Enum

    ''' <summary>
    ''' The explicit As Integer matches a VB enum's default underlying type and changes nothing in
    ''' storage. No member is 0, so an unassigned field holds a value with no name.
    ''' </summary>
    Public Enum IntrusionPartitionTransactions As Integer
        <LocalizedDescription("PartitionReady", GetType(My.Resources.EnumResource))>
        PartitionReady = 115
        <LocalizedDescription("PartitionNotReady", GetType(My.Resources.EnumResource))>
        PartitionNotReady = 116
        <LocalizedDescription("PartitionArmed", GetType(My.Resources.EnumResource))>
        PartitionArmed = 117
        <LocalizedDescription("PartitionInReadyToForceArm", GetType(My.Resources.EnumResource))>
        PartitionInReadyToForceArm = 118
        <LocalizedDescription("PartitionInAlarm", GetType(My.Resources.EnumResource))>
        PartitionInAlarm = 119
        <LocalizedDescription("PartitionDisarmed", GetType(My.Resources.EnumResource))>
        PartitionDisarmed = 120
        <LocalizedDescription("PanelBatteryTrouble", GetType(My.Resources.EnumResource))>
        PanelBatteryTrouble = 122
        <LocalizedDescription("PanelBatteryTroubleRestored", GetType(My.Resources.EnumResource))>
        PanelBatteryTroubleRestored = 123
        <LocalizedDescription("PanelACTrouble", GetType(My.Resources.EnumResource))>
        PanelACTrouble = 124
        <LocalizedDescription("PanelACRestored", GetType(My.Resources.EnumResource))>
        PanelACRestored = 125
        <LocalizedDescription("SystemBellTrouble", GetType(My.Resources.EnumResource))>
        SystemBellTrouble = 126
        <LocalizedDescription("SystemBellTroubleRestored", GetType(My.Resources.EnumResource))>
        SystemBellTroubleRestored = 127
        <LocalizedDescription("TLMLine1Trouble", GetType(My.Resources.EnumResource))>
        TLMLine1Trouble = 128
        <LocalizedDescription("TLMLine1TroubleRestored", GetType(My.Resources.EnumResource))>
        TLMLine1TroubleRestored = 129
        <LocalizedDescription("TLMLine2Trouble", GetType(My.Resources.EnumResource))>
        TLMLine2Trouble = 130
        <LocalizedDescription("TLMLine2TroubleRestored", GetType(My.Resources.EnumResource))>
        TLMLine2TroubleRestored = 131
        <LocalizedDescription("FTCTrouble", GetType(My.Resources.EnumResource))>
        FTCTrouble = 132
        <LocalizedDescription("GeneralDeviceLowBattery", GetType(My.Resources.EnumResource))>
        GeneralDeviceLowBattery = 133
        <LocalizedDescription("GeneralDeviceLowBatteryRestored", GetType(My.Resources.EnumResource))>
        GeneralDeviceLowBatteryRestored = 134
        ''' <summary>
        ''' WirelessKeyLowBattery through HandheldKeypadLowBatteryTroubleRestored (135 to 138) exist
        ''' with the same names and values in IntrusionPanelTransactions, so any of these four codes
        ''' fits either enum.
        ''' </summary>
        <LocalizedDescription("WirelessKeyLowBattery", GetType(My.Resources.EnumResource))>
        WirelessKeyLowBattery = 135
        <LocalizedDescription("WirelessKeyLowBatteryRestored", GetType(My.Resources.EnumResource))>
        WirelessKeyLowBatteryRestored = 136
        <LocalizedDescription("HandheldKeypadLowBatteryTrouble", GetType(My.Resources.EnumResource))>
        HandheldKeypadLowBatteryTrouble = 137
        <LocalizedDescription("HandheldKeypadLowBatteryTroubleRestored", GetType(My.Resources.EnumResource))>
        HandheldKeypadLowBatteryTroubleRestored = 138
        <LocalizedDescription("GeneralSystemTamper", GetType(My.Resources.EnumResource))>
        GeneralSystemTamper = 139
        <LocalizedDescription("GeneralSystemTamperRestored", GetType(My.Resources.EnumResource))>
        GeneralSystemTamperRestored = 140
        ''' <summary>
        ''' The fire pair jumps to 145 and 146, past the 141 to 144 that IntrusionPanelTransactions
        ''' uses.
        ''' </summary>
        <LocalizedDescription("FireTroubleAlarm", GetType(My.Resources.EnumResource))>
        FireTroubleAlarm = 145
        <LocalizedDescription("FireTroubleAlarmRestored", GetType(My.Resources.EnumResource))>
        FireTroubleAlarmRestored = 146
    End Enum

    ''' <summary>
    ''' No member is 0, so an unassigned field holds a value with no name. DuressAlarm through
    ''' PanicKeyAlarmRestored (108 to 114) sit between the zone codes ending at 107 and the
    ''' partition codes starting at 115.
    ''' </summary>
    Public Enum IntrusionPanelTransactions
        <LocalizedDescription("DuressAlarm", GetType(My.Resources.EnumResource))>
        DuressAlarm = 108
        <LocalizedDescription("FireKeyAlarm", GetType(My.Resources.EnumResource))>
        FireKeyAlarm = 109
        <LocalizedDescription("FireKeyAlarmRestored", GetType(My.Resources.EnumResource))>
        FireKeyAlarmRestored = 110
        <LocalizedDescription("AuxiliaryKeyAlarm", GetType(My.Resources.EnumResource))>
        AuxiliaryKeyAlarm = 111
        <LocalizedDescription("AuxiliaryKeyAlarmRestored", GetType(My.Resources.EnumResource))>
        AuxiliaryKeyAlarmRestored = 112
        <LocalizedDescription("PanicKeyAlarm", GetType(My.Resources.EnumResource))>
        PanicKeyAlarm = 113
        <LocalizedDescription("PanicKeyAlarmRestored", GetType(My.Resources.EnumResource))>
        PanicKeyAlarmRestored = 114
        ''' <summary>
        ''' FailedToArm at 121 fills the gap the partition transactions leave between
        ''' PartitionDisarmed (120) and PanelBatteryTrouble (122).
        ''' </summary>
        <LocalizedDescription("FailedToArm", GetType(My.Resources.EnumResource))>
        FailedToArm = 121
        <LocalizedDescription("WirelessKeyLowBattery", GetType(My.Resources.EnumResource))>
        WirelessKeyLowBattery = 135
        <LocalizedDescription("WirelessKeyLowBatteryRestored", GetType(My.Resources.EnumResource))>
        WirelessKeyLowBatteryRestored = 136
        <LocalizedDescription("HandheldKeypadLowBatteryTrouble", GetType(My.Resources.EnumResource))>
        HandheldKeypadLowBatteryTrouble = 137
        <LocalizedDescription("HandheldKeypadLowBatteryTroubleRestored", GetType(My.Resources.EnumResource))>
        HandheldKeypadLowBatteryTroubleRestored = 138
        ''' <summary>
        ''' The four codes 141 to 144 fill the gap between the partition transactions' tamper pair
        ''' (139, 140) and fire pair (145, 146).
        ''' </summary>
        <LocalizedDescription("HomeAutomationTrouble", GetType(My.Resources.EnumResource))>
        HomeAutomationTrouble = 141
        <LocalizedDescription("HomeAutomationTroubleRestored", GetType(My.Resources.EnumResource))>
        HomeAutomationTroubleRestored = 142
        <LocalizedDescription("TroubleStatusLEDOn", GetType(My.Resources.EnumResource))>
        TroubleStatusLEDOn = 143
        <LocalizedDescription("TroubleStatusLEDOff", GetType(My.Resources.EnumResource))>
        TroubleStatusLEDOff = 144
    End Enum

    ''' <summary>
    ''' The four panel types have explicit values 0 to 3, so the first member, at 0, is the default.
    ''' </summary>
    Public Enum IntrusionType
        <LocalizedDescription("DSCPC1616", GetType(My.Resources.EnumResource))>
        DSCPC1616 = 0
        <LocalizedDescription("DSCPC1832", GetType(My.Resources.EnumResource))>
        DSCPC1832 = 1
        <LocalizedDescription("DSCPC1864", GetType(My.Resources.EnumResource))>
        DSCPC1864 = 2
        <LocalizedDescription("DSCMaxsys", GetType(My.Resources.EnumResource))>
        DSCMaxsys = 3
    End Enum

    ''' <summary>
    ''' NotSet (0) is the default. ZoneAlarm through ZoneSecureOrRestored run 601 to 610, but not in
    ''' the order IntrusionZoneTransactions uses. For example, ZoneOpen is 609 here and 106 there,
    ''' and ZoneBypass is 607 here and 147 there.
    ''' </summary>
    Public Enum IntrusionZoneStatus
        <LocalizedDescription("NotSet", GetType(My.Resources.EnumResource))>
        NotSet = 0
        <LocalizedDescription("ZoneAlarm", GetType(My.Resources.EnumResource))>
        ZoneAlarm = 601
        <LocalizedDescription("ZoneAlarmRestored", GetType(My.Resources.EnumResource))>
        ZoneAlarmRestored = 602
        <LocalizedDescription("ZoneTamper", GetType(My.Resources.EnumResource))>
        ZoneTamper = 603
        <LocalizedDescription("ZoneTamperRestored", GetType(My.Resources.EnumResource))>
        ZoneTamperRestored = 604
        <LocalizedDescription("ZoneFault", GetType(My.Resources.EnumResource))>
        ZoneFault = 605
        <LocalizedDescription("ZoneFaultRestored", GetType(My.Resources.EnumResource))>
        ZoneFaultRestored = 606
        <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))>
        ZoneBypass = 607
        <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))>
        ZoneUnbypass = 608
        <LocalizedDescription("ZoneOpen", GetType(My.Resources.EnumResource))>
        ZoneOpen = 609
        <LocalizedDescription("ZoneSecureOrRestored", GetType(My.Resources.EnumResource))>
        ZoneSecureOrRestored = 610
        ''' <summary>
        ''' The zone alarm states the client tells apart, from 900.
        ''' </summary>
        <LocalizedDescription("Trouble_Alarm", GetType(My.Resources.EnumResource))>
        Trouble_Alarm = 900
        <LocalizedDescription("Alarm_InProcess", GetType(My.Resources.EnumResource))>
        Alarm_InProcess = 901
        <LocalizedDescription("Alarm_Ready", GetType(My.Resources.EnumResource))>
        Alarm_Ready = 902
    End Enum

    ''' <summary>
    ''' No member is 0, and the codes fall in three runs: 100 to 107, 147 and 148, and 170 to 174.
    ''' </summary>
    Public Enum IntrusionZoneTransactions
        <LocalizedDescription("ZoneAlarm", GetType(My.Resources.EnumResource))>
        ZoneAlarm = 100
        <LocalizedDescription("ZoneAlarmRestored", GetType(My.Resources.EnumResource))>
        ZoneAlarmRestored = 101
        <LocalizedDescription("ZoneTamper", GetType(My.Resources.EnumResource))>
        ZoneTamper = 102
        <LocalizedDescription("ZoneTamperRestored", GetType(My.Resources.EnumResource))>
        ZoneTamperRestored = 103
        <LocalizedDescription("ZoneFault", GetType(My.Resources.EnumResource))>
        ZoneFault = 104
        <LocalizedDescription("ZoneFaultRestored", GetType(My.Resources.EnumResource))>
        ZoneFaultRestored = 105
        <LocalizedDescription("ZoneOpen", GetType(My.Resources.EnumResource))>
        ZoneOpen = 106
        <LocalizedDescription("ZoneRestored", GetType(My.Resources.EnumResource))>
        ZoneRestored = 107
        <LocalizedDescription("ZoneBypass", GetType(My.Resources.EnumResource))>
        ZoneBypass = 147
        <LocalizedDescription("ZoneUnbypass", GetType(My.Resources.EnumResource))>
        ZoneUnbypass = 148
        ''' <summary>
        ''' ZoneLowBattery through ZoneForce (170 to 174) come right after the area codes 168 and
        ''' 169. None of them has a matching IntrusionZoneStatus member.
        ''' </summary>
        <LocalizedDescription("ZoneLowBattery", GetType(My.Resources.EnumResource))>
        ZoneLowBattery = 170
        <LocalizedDescription("ZoneFail", GetType(My.Resources.EnumResource))>
        ZoneFail = 171
        <LocalizedDescription("ZoneMissing", GetType(My.Resources.EnumResource))>
        ZoneMissing = 172
        <LocalizedDescription("ZoneTrouble", GetType(My.Resources.EnumResource))>
        ZoneTrouble = 173
        <LocalizedDescription("ZoneForce", GetType(My.Resources.EnumResource))>
        ZoneForce = 174
    End Enum

    ''' <summary>
    ''' The values are multiples of 600: Extended is twice Default, and Extended2 is three times
    ''' Default. No member is 0, so an unassigned IntrusionDelay names nothing. [Default] is
    ''' bracketed because Default is a reserved word, and its key is Default1.
    ''' </summary>
    Public Enum IntrusionDelay
        <LocalizedDescription("Default1", GetType(My.Resources.EnumResource))>
        [Default] = 600
        <LocalizedDescription("Extended", GetType(My.Resources.EnumResource))>
        Extended = 1200
        <LocalizedDescription("Extended2", GetType(My.Resources.EnumResource))>
        Extended2 = 1800
    End Enum

    ''' <summary>
    ''' JoinOff is 0 and so the default, and As Integer repeats the default underlying type.
    ''' </summary>
    Public Enum JoinMode As Integer
        <LocalizedDescription("JoinOff", GetType(My.Resources.EnumResource))>
        JoinOff = 0
        <LocalizedDescription("JoinOn", GetType(My.Resources.EnumResource))>
        JoinOn = 1
    End Enum

    ''' <summary>
    ''' The 0 default is NotSupported, not Unknown, so a field never set reads as NotSupported.
    ''' </summary>
    Public Enum LockDownStatus
        <LocalizedDescription("NotSupported", GetType(My.Resources.EnumResource))>
        NotSupported = 0
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
        Unknown = 1
        <LocalizedDescription("LockedDown", GetType(My.Resources.EnumResource))>
        LockedDown = 2
        <LocalizedDescription("NotLockedDown", GetType(My.Resources.EnumResource))>
        NotLockedDown = 3
        ''' <summary>
        ''' The client's names of LockedDown and NotLockedDown.
        ''' </summary>
        <LocalizedDescription("LockedDown", GetType(My.Resources.EnumResource))>
        Locked = LockedDown
        ''' <summary>
        ''' Unlocked shares 3 with NotLockedDown, as Locked shares 2 with LockedDown. A list built
        ''' from every member name shows each of these two keys twice, and converting 2 or 3 to a
        ''' name may give either alias.
        ''' </summary>
        <LocalizedDescription("NotLockedDown", GetType(My.Resources.EnumResource))>
        Unlocked = NotLockedDown
    End Enum

    ''' <summary>
    ''' Standard is 0 and the default.
    ''' </summary>
    Public Enum LoggingFilterType
        <LocalizedDescription("Standard", GetType(My.Resources.EnumResource))>
        Standard = 0
        <LocalizedDescription("RecordOnly", GetType(My.Resources.EnumResource))>
        RecordOnly = 1
        <LocalizedDescription("Disabled", GetType(My.Resources.EnumResource))>
        Disabled = 2
    End Enum

    ''' <summary>
    ''' Basic is 0 and the default of the two levels.
    ''' </summary>
    Public Enum LoggingLevel
        <LocalizedDescription("Basic", GetType(My.Resources.EnumResource))>
        Basic = 0
        <LocalizedDescription("Enhanced", GetType(My.Resources.EnumResource))>
        Enhanced = 1
    End Enum

    ''' <summary>
    ''' DOP is 0 and COP is 1. Like ModelTypes, this enum carries no description keys.
    ''' </summary>
    Public Enum MaskType
        DOP
        COP
    End Enum

    ''' <summary>
    ''' Values come from position: Invalid is 0 and the default, and CA8WL is 13. Inserting a member
    ''' shifts every later value; for example, one placed before CA100 moves it from 6 to 7 and
    ''' changes what any number already saved means.
    ''' </summary>
    Public Enum ModelTypes
        Invalid
        CA8000
        CA4000
        CA200
        EC2000
        EC1000
        CA100
        CA8000M
        CA4000M
        CA200M
        EC2000M
        EC1000M
        CA150M
        CA8WL
    End Enum

    ''' <summary>
    ''' Online is 0, so an unassigned field reads as Online rather than Unknown (3) or NotRegistered
    ''' (4). All values follow position.
    ''' </summary>
    Public Enum NetworkStatus
        <LocalizedDescription("Online", GetType(My.Resources.EnumResource))> Online
        <LocalizedDescription("Offline", GetType(My.Resources.EnumResource))> Offline
        <LocalizedDescription("CommissioningPending", GetType(My.Resources.EnumResource))> CommissioningPending
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown
        <LocalizedDescription("NotRegistered", GetType(My.Resources.EnumResource))> NotRegistered
    End Enum

End Namespace
