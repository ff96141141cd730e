' Names door event codes. Each member is fixed to an explicit number, with gaps between groups, so
' a code has a name only if that exact number is declared here. For example, 6, 13 or 100 gives
' False from Enum.IsDefined, and ToString returns it as a bare number. The groups are: grants,
' denials and alarms from 1; door states from 9; timed unlock at 22 and 23; qualified access
' results from 24; and dual custody from 79.
Namespace Enums
    Public Enum DoorTransactions
        ''' <summary>
        ''' AccessGranted is 1, so a zeroed DoorTransactions value names no event.
        ''' </summary>
        <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))>
        AccessGranted = 1
        <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))>
        AccessDenied = 2
        <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))>
        AlarmCleared = 3
        <LocalizedDescription("AlarmTripped", GetType(My.Resources.EnumResource))>
        AlarmTripped = 4
        <LocalizedDescription("AlarmDuress", GetType(My.Resources.EnumResource))>
        AlarmDuress = 5
        ''' <summary>
        ''' Codes 6 to 8 are not declared. DoorClosed starts the door-state group at 9.
        ''' </summary>
        <LocalizedDescription("DoorClosed", GetType(My.Resources.EnumResource))>
        DoorClosed = 9
        <LocalizedDescription("DoorHeldOpen", GetType(My.Resources.EnumResource))>
        DoorHeldOpen = 10
        <LocalizedDescription("DoorLockedManual", GetType(My.Resources.EnumResource))>
        DoorLockedManual = 11
        <LocalizedDescription("DoorUnlockedManual", GetType(My.Resources.EnumResource))>
        DoorUnlockedManual = 12
        ''' <summary>
        ''' 13 is skipped between DoorUnlockedManual at 12 and TroubleOpen at 14.
        ''' </summary>
        <LocalizedDescription("TroubleOpen", GetType(My.Resources.EnumResource))>
        TroubleOpen = 14
        <LocalizedDescription("TroubleShort", GetType(My.Resources.EnumResource))>
        TroubleShort = 15
        <LocalizedDescription("DoorLockedAuto", GetType(My.Resources.EnumResource))>
        DoorLockedAuto = 16
        <LocalizedDescription("DoorUnlockedAuto", GetType(My.Resources.EnumResource))>
        DoorUnlockedAuto = 17
        <LocalizedDescription("TimedUnlockOn", GetType(My.Resources.EnumResource))>
        TimedUnlockOn = 22
        <LocalizedDescription("TimedUnlockOff", GetType(My.Resources.EnumResource))>
        TimedUnlockOff = 23
        ''' <summary>
        ''' 24 and 25 are grants qualified by I/O state. The denials from 26 to 30 each carry the
        ''' reason for the refusal.
        ''' </summary>
        <LocalizedDescription("AccessGrantedwithIOUnsecured", GetType(My.Resources.EnumResource))>
        AccessGrantedwithIOUnsecured = 24
        <LocalizedDescription("AccessGrantedwithIOSecured", GetType(My.Resources.EnumResource))>
        AccessGrantedwithIOSecured = 25
        <LocalizedDescription("AccessDeniedCardNotInACU", GetType(My.Resources.EnumResource))>
        AccessDeniedCardNotInACU = 26
        <LocalizedDescription("AccessDeniedTimeZoneViolation", GetType(My.Resources.EnumResource))>
        AccessDeniedTimeZoneViolation = 27
        <LocalizedDescription("AccessDeniedDoorViolation", GetType(My.Resources.EnumResource))>
        AccessDeniedDoorViolation = 28
        <LocalizedDescription("AccessDeniedCardArchived", GetType(My.Resources.EnumResource))>
        AccessDeniedCardArchived = 29
        <LocalizedDescription("AccessDeniedAntipassback", GetType(My.Resources.EnumResource))>
        AccessDeniedAntipassback = 30
        <LocalizedDescription("InvalidCardKeypadCode", GetType(My.Resources.EnumResource))>
        InvalidCardKeypadCode = 39
        <LocalizedDescription("RTEDoorOpen", GetType(My.Resources.EnumResource))>
        RTEDoorOpen = 46
        <LocalizedDescription("AccessGrantedwithAntipassbackViolation", GetType(My.Resources.EnumResource))>
        AccessGrantedwithAntipassbackViolation = 61
        ''' <summary>
        ''' 79 to 83 are the dual-custody outcomes: one grant, one waiting state and three denials.
        ''' </summary>
        <LocalizedDescription("AccessGrantedDualCustody", GetType(My.Resources.EnumResource))>
        AccessGrantedDualCustody = 79
        <LocalizedDescription("AccessGrantedDualCustodyWaiting", GetType(My.Resources.EnumResource))>
        AccessGrantedDualCustodyWaiting = 80
        <LocalizedDescription("AccessDeniedDualCustodyMismatch", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyMismatch = 81
        <LocalizedDescription("AccessDeniedDualCustodyTimeout", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyTimeout = 82
        <LocalizedDescription("AccessDeniedDualCustodyInvalid", GetType(My.Resources.EnumResource))>
        AccessDeniedDualCustodyInvalid = 83
		''' <summary>
		''' AccessDeniedCardInactive is declared before 84 but holds the largest value, 158.
		''' Enum.GetValues sorts by value, so it comes last there even though its declaration comes
		''' earlier.
		''' </summary>
		<LocalizedDescription("AccessDeniedCardInactive", GetType(My.Resources.EnumResource))>
		AccessDeniedCardInactive = 158
        ''' <summary>
        ''' A denial while the door is locked out after failed access attempts; 84 follows the
        ''' dual-custody codes and is no TransactionType code.
        ''' </summary>
        <LocalizedDescription("AccessDeniedLockoutFailedAccessAttempts", GetType(My.Resources.EnumResource))>
        AccessDeniedLockoutFailedAccessAttempts = 84
    End Enum
End Namespace
