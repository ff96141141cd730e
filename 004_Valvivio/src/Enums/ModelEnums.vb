' Declares the integer-backed enumerations the model uses for device health, IOCB inputs, outputs
' and modes, floor and EPlex transactions, holiday recurrence, event actions, lock functions,
' gateway state and EPlex operation results. Every member outside GroupAccessLevelTypes carries a
' LocalizedDescription attribute that pairs it with a key and the My.Resources.EnumResource type,
' so display text lives in that resource and not in the member name. The enums hold no state and
' need no call order; callers depend on the number behind each member. Transaction and mode enums
' set every value explicitly, while several smaller enums let Visual Basic count up from the
' member before, so inserting a member there shifts every value after it.
Imports System.Resources

Namespace Enums

    ''' <summary>
    ''' Represent the severity of a health problem or whether the health status is normal.
    ''' </summary>
    Public Enum HealthProblemSeverity
        ''' <summary>
        ''' Values are spaced 0, 3, 5 and 10 rather than counted, so numeric comparison ranks them:
        ''' Unregistered (5) sits above Warning (3) and below Critical (10), and taking the larger
        ''' of Warning and Unregistered yields Unregistered. Normal being 0 also makes it the value
        ''' a field of this type holds before anything is assigned.
        ''' </summary>
        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))>
        Normal = 0
        <LocalizedDescription("Warning", GetType(My.Resources.EnumResource))>
        Warning = 3
        <LocalizedDescription("Unregistered", GetType(My.Resources.EnumResource))>
        Unregistered = 5
        <LocalizedDescription("Critical", GetType(My.Resources.EnumResource))>
        Critical = 10
    End Enum

    ''' <summary>
    ''' Output codes are explicit and sparse (3, 4, 6, 7, 18, 19); casting any other integer to this
    ''' type gives a value with no named member and no resource key. AlarmCleared and AlarmTripped
    ''' use the same 3 and 4 as the input enum below, so a bare number alone does not tell which of
    ''' the two enums it belongs to.
    ''' </summary>
    Public Enum IOCBOutputTransactions
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3

        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4

        <LocalizedDescription("AuxiliaryOutputOnManual", GetType(My.Resources.EnumResource))>
        AuxiliaryOutputOnManual = 6

        <LocalizedDescription("AuxiliaryOutputOffManual", GetType(My.Resources.EnumResource))>
        AuxiliaryOutputOffManual = 7

        ''' <summary>
        ''' Here Off is 18 and On is 19, the reverse of the manual pair where On is 6 and Off is 7,
        ''' so the two pairs do not share one ordering between On and Off.
        ''' </summary>
        <LocalizedDescription("AuxiliaryOutputOffAuto", GetType(My.Resources.EnumResource))>
        AuxiliaryOutputOffAuto = 18

        <LocalizedDescription("AuxiliaryOutputOnAuto", GetType(My.Resources.EnumResource))>
        AuxiliaryOutputOnAuto = 19
    End Enum

    ''' <summary>
    ''' Input codes are likewise fixed by explicit values with gaps (3, 4, 14, 15, 50, 51, 54, 55).
    ''' Reordering these lines changes nothing, but editing a number changes which member any stored
    ''' or received integer maps back to.
    ''' </summary>
    Public Enum IOCBInputTransactions
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3

        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4

        <LocalizedDescription("TroubleOpen", GetType(My.Resources.EnumResource))>
        TroubleOpen = 14

        <LocalizedDescription("TroubleShort", GetType(My.Resources.EnumResource))>
        TroubleShort = 15

        <LocalizedDescription("SupervisedInputDisarmedManual", GetType(My.Resources.EnumResource))>
        SupervisedInputDisarmedManual = 50

        <LocalizedDescription("SupervisedInputArmedManual", GetType(My.Resources.EnumResource))>
        SupervisedInputArmedManual = 51

        ''' <summary>
        ''' Armed and disarmed swap order between the manual pair (50 disarmed, 51 armed) and the
        ''' automatic pair (54 armed, 55 disarmed), so neither an even or odd value nor a fixed
        ''' offset separates armed from disarmed across both pairs.
        ''' </summary>
        <LocalizedDescription("SupervisedInputArmedAuto", GetType(My.Resources.EnumResource))>
        SupervisedInputArmedAuto = 54

        <LocalizedDescription("SupervisedInputDisarmedAuto", GetType(My.Resources.EnumResource))>
        SupervisedInputDisarmedAuto = 55
    End Enum

    ''' <summary>
    ''' Modes run without gaps from 0 to 11, each set explicitly, so a new mode can be appended at
    ''' 12 without moving the others. NotUsed at 0 is what an unassigned field of this type holds.
    ''' </summary>
    Public Enum IOCBMode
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
    ''' Floor codes are explicit and come in pairs: timed unlock on and off at 22 and 23, then
    ''' secured and unsecured at 56 to 59 with the automatic pair before the manual one. None of
    ''' these numbers overlap the IOCB transaction values above.
    ''' </summary>
    Public Enum FloorTransactions
        <LocalizedDescription("TimedUnlockOn", GetType(My.Resources.EnumResource))>
        TimedUnlockOn = 22

        <LocalizedDescription("TimedUnlockOff", GetType(My.Resources.EnumResource))>
        TimedUnlockOff = 23

        <LocalizedDescription("FloorSecuredAuto", GetType(My.Resources.EnumResource))>
        FloorSecuredAuto = 56

        <LocalizedDescription("FloorUnsecuredAuto", GetType(My.Resources.EnumResource))>
        FloorUnsecuredAuto = 57

        <LocalizedDescription("FloorSecuredManual", GetType(My.Resources.EnumResource))>
        FloorSecuredManual = 58

        <LocalizedDescription("FloorUnsecuredManual", GetType(My.Resources.EnumResource))>
        FloorUnsecuredManual = 59
    End Enum

    ''' <summary>
    ''' Once is set to 0 and the next two members count on to 1 and 2, so Convergent's explicit 3 is
    ''' the number counting would have given anyway; inserting a member before Convergent would
    ''' leave two members sharing 3.
    ''' </summary>
    Public Enum HolidayRecurrenceMode
        <LocalizedDescription("Once", GetType(My.Resources.EnumResource))>
        Once = 0
        <LocalizedDescription("Annually", GetType(My.Resources.EnumResource))>
        Annually
        <LocalizedDescription("AnnuallyBasedOnPattern", GetType(My.Resources.EnumResource))>
        AnnuallyBasedOnPattern
        <LocalizedDescription("Convergent", GetType(My.Resources.EnumResource))>
        Convergent = 3
    End Enum

    ''' <summary>
    ''' The four long names take implicit values 0 to 3 and the four short names are assigned from
    ''' them, so Command equals CommandAction, Email equals EmailAction and so on, each pair sharing
    ''' one resource key. Parsing either name gives the same value, but turning a value back into
    ''' text with ToString or Enum.GetName may return either name, and Enum.GetValues lists eight
    ''' entries, two per value, so a list built from it shows each action twice.
    ''' </summary>
    Public Enum EventActionType
        <LocalizedDescription("CommandAction", GetType(My.Resources.EnumResource))>
        CommandAction
        <LocalizedDescription("EmailAction", GetType(My.Resources.EnumResource))>
        EmailAction
        <LocalizedDescription("MapAction", GetType(My.Resources.EnumResource))>
        MapAction
        <LocalizedDescription("VideoAction", GetType(My.Resources.EnumResource))>
        VideoAction
        ''' <summary>
        ''' The short names the client uses, with the values of the members above.
        ''' </summary>
        <LocalizedDescription("CommandAction", GetType(My.Resources.EnumResource))>
        Command = CommandAction
        <LocalizedDescription("EmailAction", GetType(My.Resources.EnumResource))>
        Email = EmailAction
        <LocalizedDescription("MapAction", GetType(My.Resources.EnumResource))>
        Map = MapAction
        <LocalizedDescription("VideoAction", GetType(My.Resources.EnumResource))>
        Video = VideoAction
    End Enum

    ''' <summary>
    ''' Lock functions are numbered 0 to 6 explicitly, the five lock types first and the two relay
    ''' functions at 5 and 6; EntryLock at 0 is what an unassigned field holds.
    ''' </summary>
    Public Enum FunctionType
        <LocalizedDescription("EntryLock", GetType(My.Resources.EnumResource))>
        EntryLock = 0
        <LocalizedDescription("ResidenceLock", GetType(My.Resources.EnumResource))>
        ResidenceLock = 1
        <LocalizedDescription("PrivacyLock", GetType(My.Resources.EnumResource))>
        PrivacyLock = 2
        <LocalizedDescription("DeadlatchLock", GetType(My.Resources.EnumResource))>
        DeadlatchLock = 3
        <LocalizedDescription("SwingboltLock", GetType(My.Resources.EnumResource))>
        SwingboltLock = 4
        ''' <summary>
        ''' The relay functions of the wireless lock models (EPlexLocks ePlex8500WiFi, WRX, PBLE).
        ''' </summary>
        <LocalizedDescription("ApartmentRelay", GetType(My.Resources.EnumResource))>
        ApartmentRelay = 5
        <LocalizedDescription("CornerRelay", GetType(My.Resources.EnumResource))>
        CornerRelay = 6
    End Enum

    ''' <summary>
    ''' Unlike the other enums here, these members carry no LocalizedDescription and so no resource
    ''' key. Their values are implicit, All 0, Doors 1, ElevatorFloors 2 and EPlexDoors 3, so
    ''' inserting a member shifts those after it.
    ''' </summary>
    Public Enum GroupAccessLevelTypes
        All
        Doors
        ElevatorFloors
        EPlexDoors
    End Enum

    ''' <summary>
    ''' NotBusy is set to 0 and Busy counts on to 1, so a field of this type that was never assigned
    ''' reads as NotBusy.
    ''' </summary>
    Public Enum GatewayBusy
        <LocalizedDescription("NotBusy", GetType(My.Resources.EnumResource))>
        NotBusy = 0
        <LocalizedDescription("Busy", GetType(My.Resources.EnumResource))>
        Busy
    End Enum

    ''' <summary>
    ''' The three modes count 0, 1 and 2 from CardOnly; any integer outside that range casts to a
    ''' value with no member and no resource key.
    ''' </summary>
    Public Enum EPlexTimeZoneMode
        <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))>
        CardOnly = 0
        <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))>
        CardAndKeypad
        <LocalizedDescription("PINOnly", GetType(My.Resources.EnumResource))>
        PINOnly
    End Enum

    ''' <summary>
    ''' Modes count from NotUsed at 0 to EmergencyPassage at 3. The Lockdown member names its key as
    ''' LockDown with a capital D, so member name and key differ and renaming one does not rename
    ''' the other.
    ''' </summary>
    Public Enum EPlexPresent3Modes
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <LocalizedDescription("DoorToggle", GetType(My.Resources.EnumResource))>
        DoorToggle
        <LocalizedDescription("LockDown", GetType(My.Resources.EnumResource))>
        Lockdown
        <LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))>
        EmergencyPassage
    End Enum

    ''' <summary>
    ''' NotUsed is -1 so that 0 belongs to Manager; a field of this type left at its default
    ''' therefore reads as Manager, not NotUsed, and has to be set to NotUsed explicitly. The other
    ''' values skip 1 and 3, so casting either of those gives a value with no member.
    ''' </summary>
    Public Enum EPlexPersonTypes
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = -1
        <LocalizedDescription("Manager", GetType(My.Resources.EnumResource))>
        Manager = 0
        <LocalizedDescription("Guest", GetType(My.Resources.EnumResource))>
        Guest = 2
        <LocalizedDescription("MUnit", GetType(My.Resources.EnumResource))>
        MUnit = 4
    End Enum

    ''' <summary>
    ''' Every status takes an implicit value counted from Unknown at 0: Success is 1, Failed 2,
    ''' Created 3, Pending 4, and so on through CancelRejected at 24. With nothing numbered
    ''' explicitly, inserting a member anywhere but the end renumbers every later status, changing
    ''' the meaning of any integer already stored or passed on.
    ''' </summary>
    Public Enum EPlexOperationStatus
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
        Unknown
        ''' <summary>
        ''' The key named here is Successful while the member is Success, so the key to edit for
        ''' this member's text does not follow its name.
        ''' </summary>
        <LocalizedDescription("Successful", GetType(My.Resources.EnumResource))>
        Success
        <LocalizedDescription("Failed", GetType(My.Resources.EnumResource))>
        Failed
        ''' <summary>
        ''' Created is paired with the key NewPackage, not a key matching its name, so this member's
        ''' text is found under NewPackage.
        ''' </summary>
        <LocalizedDescription("NewPackage", GetType(My.Resources.EnumResource))>
        Created
        <LocalizedDescription("Pending", GetType(My.Resources.EnumResource))>
        Pending
        ''' <summary>
        ''' The targeted pending states PendingToClient (5) to PendingToSubPub (8) directly follow
        ''' Pending (4), so a range check from 4 to 8 covers this run, while PendingForGracePeriod
        ''' at 17 and Queued at 20 fall outside it.
        ''' </summary>
        <LocalizedDescription("PendingToClient", GetType(My.Resources.EnumResource))>
        PendingToClient
        <LocalizedDescription("PendingToHub", GetType(My.Resources.EnumResource))>
        PendingToHub
        <LocalizedDescription("PendingToLock", GetType(My.Resources.EnumResource))>
        PendingToLock
        <LocalizedDescription("PendingToSubPub", GetType(My.Resources.EnumResource))>
        PendingToSubPub
        <LocalizedDescription("Cancelled", GetType(My.Resources.EnumResource))>
        Cancelled
        <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))>
        AccessDenied
        <LocalizedDescription("UnableToDeliver", GetType(My.Resources.EnumResource))>
        UnableToDeliver
        <LocalizedDescription("NotRespond", GetType(My.Resources.EnumResource))>
        NotRespond
        <LocalizedDescription("TimeOut", GetType(My.Resources.EnumResource))>
        TimeOut
        ''' <summary>
        ''' Success (1), DelayedSuccess (14) and Completed (16) are three separate values, so a test
        ''' for Success alone matches neither of the other two.
        ''' </summary>
        <LocalizedDescription("DelayedSuccess", GetType(My.Resources.EnumResource))>
        DelayedSuccess
        <LocalizedDescription("DelayedError", GetType(My.Resources.EnumResource))>
        DelayedError
        <LocalizedDescription("Completed", GetType(My.Resources.EnumResource))>
        Completed
        <LocalizedDescription("PendingForGracePeriod", GetType(My.Resources.EnumResource))>
        PendingForGracePeriod
        <LocalizedDescription("NeedConfirmation", GetType(My.Resources.EnumResource))>
        NeedConfirmation
        <LocalizedDescription("NotSupported", GetType(My.Resources.EnumResource))>
        NotSupported
        <LocalizedDescription("Queued", GetType(My.Resources.EnumResource))>
        Queued
        ''' <summary>
        ''' The four Cancel reasons take 21 to 24 at the end of the list, apart from Cancelled at 9;
        ''' they are separate members, so a test for Cancelled alone does not match them.
        ''' </summary>
        <LocalizedDescription("CancelWrongLockModel", GetType(My.Resources.EnumResource))>
        CancelWrongLockModel
        <LocalizedDescription("CancelTxFailure", GetType(My.Resources.EnumResource))>
        CancelTxFailure
        <LocalizedDescription("CancelLowBattery", GetType(My.Resources.EnumResource))>
        CancelLowBattery
        <LocalizedDescription("CancelRejected", GetType(My.Resources.EnumResource))>
        CancelRejected
    End Enum

    ''' <summary>
    ''' Codes are explicit and far from contiguous, from AccessGranted at 1 to
    ''' TemporaryCardCancelled at 429, with gaps such as 2, 3, 5 to 8 and 168 to 299. AlarmTripped
    ''' reuses 4 as in the IOCB enums, and an integer not listed here casts to an unnamed value with
    ''' no resource key.
    ''' </summary>
    Public Enum EPlexTransactions
        <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))>
        AccessGranted = 1

        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4

        <LocalizedDescription("DoorClosed", GetType(My.Resources.EnumResource))>
        DoorClosed = 9

        <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))>
        DoorHeldOpen = 10

        <LocalizedDescription("DoorLockedManual", GetType(My.Resources.EnumResource))>
        DoorLockedManual = 11

        <LocalizedDescription("DoorUnlockedManual", GetType(My.Resources.EnumResource))>
        DoorUnlockedManual = 12

        <LocalizedDescription("DoorLockedAuto", GetType(My.Resources.EnumResource))>
        DoorLockedAuto = 16

        <LocalizedDescription("DoorUnlockedAuto", GetType(My.Resources.EnumResource))>
        DoorUnlockedAuto = 17

        ''' <summary>
        ''' Access-denied codes are scattered: 26 and 27 here, 37 for a PIN and 410 for an incorrect
        ''' credential, so no single range selects all of them.
        ''' </summary>
        <LocalizedDescription("AccessDeniedCardNotInACU", GetType(My.Resources.EnumResource))>
        AccessDeniedCardNotInACU = 26

        <LocalizedDescription("AccessDeniedTimeZoneViolation", GetType(My.Resources.EnumResource))>
        AccessDeniedTimeZoneViolation = 27

        <LocalizedDescription("PanelClearMemory", GetType(My.Resources.EnumResource))>
        PanelClearMemory = 34

        <LocalizedDescription("AccessDeniedPINNotInACU", GetType(My.Resources.EnumResource))>
        AccessDeniedPINNotInACU = 37

        <LocalizedDescription("InvalidCardKeypadCode", GetType(My.Resources.EnumResource))>
        InvalidCardKeypadCode = 39

        ''' <summary>
        ''' The two battery codes, 166 and 167, sit alone between 39 and 300, apart from both
        ''' neighbouring groups.
        ''' </summary>
        <LocalizedDescription("BatteryLowCritical", GetType(My.Resources.EnumResource))>
        BatteryLowCritical = 166

        <LocalizedDescription("BatteryOK", GetType(My.Resources.EnumResource))>
        BatteryOK = 167

        ''' <summary>
        ''' From Pulse at 300 the codes mostly climb by one but leave holes, for example 302, 307,
        ''' 310, 311, 316, 318, 319, 322, 323, 325 to 327, 329, 348, 349, 389 and 398. Each value is
        ''' set on its own, so editing one leaves the others in place but changes which member that
        ''' integer maps to.
        ''' </summary>
        <LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))>
        Pulse = 300

        <LocalizedDescription("KeyOverrideDetected", GetType(My.Resources.EnumResource))>
        KeyOverrideDetected = 301

        <LocalizedDescription("FailedAttemptPenalty", GetType(My.Resources.EnumResource))>
        FailedAttemptPenalty = 303

        <LocalizedDescription("DeadboltProjected", GetType(My.Resources.EnumResource))>
        DeadboltProjected = 304

        <LocalizedDescription("DeadboltRetracted", GetType(My.Resources.EnumResource))>
        DeadboltRetracted = 305

        <LocalizedDescription("LowVoltageShutdown", GetType(My.Resources.EnumResource))>
        LowVoltageShutdown = 306

        <LocalizedDescription("ClockPowerFailure", GetType(My.Resources.EnumResource))>
        ClockPowerFailure = 308

        <LocalizedDescription("CardDeviceError", GetType(My.Resources.EnumResource))>
        CardDeviceError = 309

        <LocalizedDescription("EnableRemoteUnlock", GetType(My.Resources.EnumResource))>
        EnableRemoteUnlock = 312

        <LocalizedDescription("DisableRemoteUnlock", GetType(My.Resources.EnumResource))>
        DisableRemoteUnlock = 313

        <LocalizedDescription("PrivacyEnabled", GetType(My.Resources.EnumResource))>
        PrivacyEnabled = 314

        <LocalizedDescription("PrivacyDisabled", GetType(My.Resources.EnumResource))>
        PrivacyDisabled = 315

        <LocalizedDescription("ClockDeviceError", GetType(My.Resources.EnumResource))>
        ClockDeviceError = 317

        <LocalizedDescription("DSTStart", GetType(My.Resources.EnumResource))>
        DSTStart = 320

        <LocalizedDescription("DSTEnd", GetType(My.Resources.EnumResource))>
        DSTEnd = 321

        <LocalizedDescription("TimedPassageModeEnd", GetType(My.Resources.EnumResource))>
        TimedPassageModeEnd = 324

        <LocalizedDescription("LockedbyUser", GetType(My.Resources.EnumResource))>
        LockedbyUser = 328

        <LocalizedDescription("StartManualProgrammingMode", GetType(My.Resources.EnumResource))>
        StartManualProgrammingMode = 330

        <LocalizedDescription("EndManualProgrammingMode", GetType(My.Resources.EnumResource))>
        EndManualProgrammingMode = 331

        <LocalizedDescription("StartCommunications", GetType(My.Resources.EnumResource))>
        StartCommunications = 332

        <LocalizedDescription("EndCommunications", GetType(My.Resources.EnumResource))>
        EndCommunications = 333

        <LocalizedDescription("AuditDownload", GetType(My.Resources.EnumResource))>
        AuditDownload = 334

        <LocalizedDescription("SetDate", GetType(My.Resources.EnumResource))>
        SetDate = 335

        <LocalizedDescription("SetTime", GetType(My.Resources.EnumResource))>
        SetTime = 336

        <LocalizedDescription("EnableAccessUser", GetType(My.Resources.EnumResource))>
        EnableAccessUser = 337

        <LocalizedDescription("DisableAccessUser", GetType(My.Resources.EnumResource))>
        DisableAccessUser = 338

        <LocalizedDescription("EnableMUnitUser", GetType(My.Resources.EnumResource))>
        EnableMUnitUser = 339

        <LocalizedDescription("DisableMUnitUser", GetType(My.Resources.EnumResource))>
        DisableMUnitUser = 340

        <LocalizedDescription("EnableServiceUser", GetType(My.Resources.EnumResource))>
        EnableServiceUser = 341

        <LocalizedDescription("DisableServiceUser", GetType(My.Resources.EnumResource))>
        DisableServiceUser = 342

        <LocalizedDescription("EnableGuest", GetType(My.Resources.EnumResource))>
        EnableGuest = 343

        <LocalizedDescription("DisableGuest", GetType(My.Resources.EnumResource))>
        DisableGuest = 344

        <LocalizedDescription("EnableAllUSers", GetType(My.Resources.EnumResource))>
        EnableAllUSers = 345

        <LocalizedDescription("DisableAllUsers", GetType(My.Resources.EnumResource))>
        DisableAllUsers = 346

        <LocalizedDescription("DeleteAllUsers", GetType(My.Resources.EnumResource))>
        DeleteAllUsers = 347

        <LocalizedDescription("EnableLockoutMode", GetType(My.Resources.EnumResource))>
        EnableLockoutMode = 350

        <LocalizedDescription("DisableLockoutMode", GetType(My.Resources.EnumResource))>
        DisableLockoutMode = 351

        <LocalizedDescription("SetUnlockTime", GetType(My.Resources.EnumResource))>
        SetUnlockTime = 352

        <LocalizedDescription("SetTamperLimit", GetType(My.Resources.EnumResource))>
        SetTamperLimit = 353

        <LocalizedDescription("SetTamperPenalty", GetType(My.Resources.EnumResource))>
        SetTamperPenalty = 354

        <LocalizedDescription("ResetDefaults", GetType(My.Resources.EnumResource))>
        ResetDefaults = 355

        <LocalizedDescription("ManualDiagnostic", GetType(My.Resources.EnumResource))>
        ManualDiagnostic = 356

        <LocalizedDescription("SetBuzzerVolume", GetType(My.Resources.EnumResource))>
        SetBuzzerVolume = 357

        <LocalizedDescription("SetPassageModeDuration", GetType(My.Resources.EnumResource))>
        SetPassageModeDuration = 358

        <LocalizedDescription("MasterComboChange", GetType(My.Resources.EnumResource))>
        MasterComboChange = 359

        <LocalizedDescription("EnableManager", GetType(My.Resources.EnumResource))>
        EnableManager = 360

        <LocalizedDescription("DisableManager", GetType(My.Resources.EnumResource))>
        DisableManager = 361

        <LocalizedDescription("ThumbturnPresent", GetType(My.Resources.EnumResource))>
        ThumbturnPresent = 362

        <LocalizedDescription("ThumbturnNotPresent", GetType(My.Resources.EnumResource))>
        ThumbturnNotPresent = 363

        ''' <summary>
        ''' The four LockFunction codes 364 to 367 report a lock function as a transaction and are
        ''' numbered apart from the FunctionType enum above, where EntryLock is 0, so casting one
        ''' enum's value to the other does not convert between them.
        ''' </summary>
        <LocalizedDescription("LockFunctionEntryLock", GetType(My.Resources.EnumResource))>
        LockFunctionEntryLock = 364

        <LocalizedDescription("LockFunctionFrontDoorLock", GetType(My.Resources.EnumResource))>
        LockFunctionFrontDoorLock = 365

        <LocalizedDescription("LockFunctionApartmentCorridorLock", GetType(My.Resources.EnumResource))>
        LockFunctionApartmentCorridorLock = 366

        <LocalizedDescription("LockFunctionPrivacyLock", GetType(My.Resources.EnumResource))>
        LockFunctionPrivacyLock = 367

        <LocalizedDescription("BootloaderEntry", GetType(My.Resources.EnumResource))>
        BootloaderEntry = 368

        <LocalizedDescription("PrivilegedUserPassageMode", GetType(My.Resources.EnumResource))>
        PrivilegedUserPassageMode = 369

        <LocalizedDescription("LatchHoldbackwithKey", GetType(My.Resources.EnumResource))>
        LatchHoldbackwithKey = 370

        <LocalizedDescription("LatchHoldbackOffwithKey", GetType(My.Resources.EnumResource))>
        LatchHoldbackOffwithKey = 371

        <LocalizedDescription("SwingboltmovedwithKey", GetType(My.Resources.EnumResource))>
        SwingboltmovedwithKey = 372

        ''' <summary>
        ''' The latch holdback and swingbolt codes from 370 to 381 run without gaps, so a range
        ''' check from 370 to 381 selects that whole block.
        ''' </summary>
        <LocalizedDescription("LatchHoldbackEngageDisengageTimeout", GetType(My.Resources.EnumResource))>
        LatchHoldbackEngageDisengageTimeout = 373

        <LocalizedDescription("LatchHoldbackEngaged", GetType(My.Resources.EnumResource))>
        LatchHoldbackEngaged = 374

        <LocalizedDescription("LatchHoldbackDisengaged", GetType(My.Resources.EnumResource))>
        LatchHoldbackDisengaged = 375

        <LocalizedDescription("SwingboltEngageRetractTimeout", GetType(My.Resources.EnumResource))>
        SwingboltEngageRetractTimeout = 376

        <LocalizedDescription("SwingboltMoved", GetType(My.Resources.EnumResource))>
        SwingboltMoved = 377

        <LocalizedDescription("LatchHoldbackEnabled", GetType(My.Resources.EnumResource))>
        LatchHoldbackEnabled = 378

        <LocalizedDescription("LatchHoldbackDisabled", GetType(My.Resources.EnumResource))>
        LatchHoldbackDisabled = 379

        <LocalizedDescription("LocksettoLatchHoldbackfunction", GetType(My.Resources.EnumResource))>
        LocksettoLatchHoldbackfunction = 380

        <LocalizedDescription("LocksettoSwingboltfunction", GetType(My.Resources.EnumResource))>
        LocksettoSwingboltfunction = 381

        <LocalizedDescription("ZACEntered", GetType(My.Resources.EnumResource))>
        ZACEntered = 382

        <LocalizedDescription("ZACAccepted", GetType(My.Resources.EnumResource))>
        ZACAccepted = 383

        <LocalizedDescription("ZACRejected", GetType(My.Resources.EnumResource))>
        ZACRejected = 384

        <LocalizedDescription("LockPaged", GetType(My.Resources.EnumResource))>
        LockPaged = 385

        ''' <summary>
        ''' The emergency codes 386 to 388 end with the cancel, while the keypad block 403 to 405
        ''' starts with it; adding 17 to EmergencyLockdown (386) lands on KeypadEmergencyCancel
        ''' (403), not KeypadEmergencyLockdown (404), so no fixed offset maps one block onto the
        ''' other.
        ''' </summary>
        <LocalizedDescription("EmergencyLockdown", GetType(My.Resources.EnumResource))>
        EmergencyLockdown = 386

        <LocalizedDescription("EmergencyPassage", GetType(My.Resources.EnumResource))>
        EmergencyPassage = 387

        <LocalizedDescription("CancelEmergency", GetType(My.Resources.EnumResource))>
        CancelEmergency = 388

        <LocalizedDescription("IndividualLockdown", GetType(My.Resources.EnumResource))>
        IndividualLockdown = 390

        <LocalizedDescription("CancelIndividualCommand", GetType(My.Resources.EnumResource))>
        CancelIndividualCommand = 391

        <LocalizedDescription("RFBoarddetected", GetType(My.Resources.EnumResource))>
        RFBoarddetected = 392

        <LocalizedDescription("RFBoardnotdetected", GetType(My.Resources.EnumResource))>
        RFBoardnotdetected = 393

        <LocalizedDescription("ConnectedtoNetwork", GetType(My.Resources.EnumResource))>
        ConnectedtoNetwork = 394

        <LocalizedDescription("LockProgramming", GetType(My.Resources.EnumResource))>
        LockProgramming = 395

        <LocalizedDescription("Lockreprogramming", GetType(My.Resources.EnumResource))>
        Lockreprogramming = 396

        <LocalizedDescription("LockDiagnostics", GetType(My.Resources.EnumResource))>
        LockDiagnostics = 397

        <LocalizedDescription("ClockUpdated", GetType(My.Resources.EnumResource))>
        ClockUpdated = 399

        <LocalizedDescription("LockStatus", GetType(My.Resources.EnumResource))>
        LockStatus = 400

        <LocalizedDescription("LockAudit", GetType(My.Resources.EnumResource))>
        LockAudit = 401

        <LocalizedDescription("RemoteCommandfailed", GetType(My.Resources.EnumResource))>
        RemoteCommandfailed = 402

        <LocalizedDescription("KeypadEmergencyCancel", GetType(My.Resources.EnumResource))>
        KeypadEmergencyCancel = 403

        <LocalizedDescription("KeypadEmergencyLockdown", GetType(My.Resources.EnumResource))>
        KeypadEmergencyLockdown = 404

        <LocalizedDescription("KeypadEmergencyPassage", GetType(My.Resources.EnumResource))>
        KeypadEmergencyPassage = 405

        <LocalizedDescription("ProgrammingDone", GetType(My.Resources.EnumResource))>
        ProgrammingDone = 406

        <LocalizedDescription("ProgrammingFailed", GetType(My.Resources.EnumResource))>
        ProgrammingFailed = 407

        <LocalizedDescription("AudituserhasnoProxCard", GetType(My.Resources.EnumResource))>
        AudituserhasnoProxCard = 408

        <LocalizedDescription("WirelessEmergencynotSupported", GetType(My.Resources.EnumResource))>
        WirelessEmergencynotSupported = 409

        <LocalizedDescription("AccessDeniedIncorrectCredential", GetType(My.Resources.EnumResource))>
        AccessDeniedIncorrectCredential = 410

        ''' <summary>
        ''' The file failure codes 411 to 416 form one consecutive block directly after
        ''' AccessDeniedIncorrectCredential at 410.
        ''' </summary>
        <LocalizedDescription("FileOpenFail", GetType(My.Resources.EnumResource))>
        FileOpenFail = 411

        <LocalizedDescription("FileCloseFail", GetType(My.Resources.EnumResource))>
        FileCloseFail = 412

        <LocalizedDescription("FileHeaderWriteFail", GetType(My.Resources.EnumResource))>
        FileHeaderWriteFail = 413

        <LocalizedDescription("FileRecordWriteFail", GetType(My.Resources.EnumResource))>
        FileRecordWriteFail = 414

        <LocalizedDescription("FileAddUserFail", GetType(My.Resources.EnumResource))>
        FileAddUserFail = 415

        <LocalizedDescription("FileDeleteUserFail", GetType(My.Resources.EnumResource))>
        FileDeleteUserFail = 416

        <LocalizedDescription("OTAUnknownCommand", GetType(My.Resources.EnumResource))>
        OTAUnknownCommand = 417

        <LocalizedDescription("InvalidLRC", GetType(My.Resources.EnumResource))>
        InvalidLRC = 418

        <LocalizedDescription("LockEventUnknown", GetType(My.Resources.EnumResource))>
        LockEventUnknown = 419

        ''' <summary>
        ''' After OpenedfromInside at 420 the values skip 421 and 422, then 425 to 427, so the last
        ''' member, TemporaryCardCancelFailed, is 429 while the enum has far fewer members than
        ''' that.
        ''' </summary>
        <LocalizedDescription("OpenedfromInside", GetType(My.Resources.EnumResource))>
        OpenedfromInside = 420

        <LocalizedDescription("ResidentLockoutModeEnabled", GetType(My.Resources.EnumResource))>
        ResidentLockoutModeEnabled = 423

        <LocalizedDescription("ResidentLockoutModeDisabled", GetType(My.Resources.EnumResource))>
        ResidentLockoutModeDisabled = 424

        <LocalizedDescription("TemporaryCardCancelled", GetType(My.Resources.EnumResource))>
        TemporaryCardCancelled = 428

        <LocalizedDescription("TemporaryCardCancelFailed", GetType(My.Resources.EnumResource))>
        TemporaryCardCancelFailed = 429
    End Enum

End Namespace
